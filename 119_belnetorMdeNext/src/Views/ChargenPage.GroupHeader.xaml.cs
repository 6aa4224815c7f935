/*
 * Builds the group-header cell for a grouped list: each call to LoadDataTemplate returns a new
 * ViewCell holding a coloured StackLayout with a bold, tail-truncated Label bound to the group's
 * Caption and CaptionVisible properties. Colours come from FindResource, which searches
 * parentValues first and only then the application resources, so parentValues must be set before
 * loading for page-level colours to apply.
 */
using Xamarin.Forms;
using Xamarin.Forms.Internals;


namespace belnetor.Mde.Next.Views
{
	public partial class ChargenPage : Xamarin.Forms.ContentPage
	{
	private sealed class GroupHeaderTemplateLoader
	{
		internal object[] parentValues;

		internal ChargenPage root;

		public GroupHeaderTemplateLoader()
		{
		}

		internal object LoadDataTemplate()
		{
			Xamarin.Forms.ViewCell viewCell = new Xamarin.Forms.ViewCell();
			// Each cell gets its own name scope, so names registered inside one header cell stay
			// separate from those of other cells.
			NameScope.SetNameScope(viewCell, new NameScope());
			Xamarin.Forms.StackLayout stackLayout = new Xamarin.Forms.StackLayout();
			stackLayout.HorizontalOptions = LayoutOptions.FillAndExpand;
			stackLayout.BackgroundColor = (Color)FindResource("BlueLight");
			Xamarin.Forms.Label label = new Xamarin.Forms.Label();
			label.Margin = new Thickness(5.0);
			label.SetBinding(Label.TextProperty, "Caption");
			label.SetBinding(VisualElement.IsVisibleProperty, "CaptionVisible");
			label.FontSize = 18.0;
			label.FontAttributes = FontAttributes.Bold;
			label.TextColor = (Color)FindResource("BlueDarkest");
			label.LineBreakMode = LineBreakMode.TailTruncation;
			label.MinimumHeightRequest = 24.0;
			label.HorizontalOptions = LayoutOptions.StartAndExpand;
			stackLayout.Children.Add(label);
			viewCell.View = stackLayout;
			return viewCell;
		}

		private object FindResource(string key)
		{
			if (parentValues != null)
			{
				// The first entry in array order whose resources hold the key wins; entries that
				// are not visual elements, or have no resources, are skipped.
				foreach (object parent in parentValues)
				{
					VisualElement element = parent as VisualElement;
					if (element != null && element.Resources != null && element.Resources.TryGetValue(key, out object value))
					{
						return value;
					}
				}
			}
			// Reached when parentValues is null or no parent defines the key.
			return Application.Current.Resources[key];
		}
	}
	}
}
