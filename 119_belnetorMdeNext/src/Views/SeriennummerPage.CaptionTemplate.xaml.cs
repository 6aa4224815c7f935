/*
 * Builds the data template for caption rows: each row is a bold, tail-truncated label bound to
 * Caption and CaptionVisible, placed in a light-blue stack layout, with colors looked up in the
 * page's resources before the application's.
 */
using belnetor.Mde.Next.Behaviors;
using belnetor.Mde.Next.Resources;
using belnetor.Mde.Next.ViewModels;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace belnetor.Mde.Next.Views
{
	public partial class SeriennummerPage : ContentPage
	{
		private DataTemplate CreateCaptionCellTemplate()
		{
			// The factory lambda runs once for each cell created, so every row gets its own label
			// and layout.
			return new DataTemplate(() =>
			{
				var captionLabel = new Label
				{
					Margin = new Thickness(5),
					FontSize = 18,
					FontAttributes = FontAttributes.Bold,
					TextColor = LookupColor("BlueDarkest"),
					LineBreakMode = LineBreakMode.TailTruncation,
					MinimumHeightRequest = 24,
					HorizontalOptions = LayoutOptions.StartAndExpand
				};
				captionLabel.SetBinding(Label.TextProperty, "Caption");
				captionLabel.SetBinding(VisualElement.IsVisibleProperty, "CaptionVisible");

				var captionLayout = new StackLayout
				{
					HorizontalOptions = LayoutOptions.FillAndExpand,
					BackgroundColor = LookupColor("BlueLight")
				};
				captionLayout.Children.Add(captionLabel);

				return new ViewCell { View = captionLayout };
			});
		}

		private Color LookupColor(string key)
		{
			// A key in the page's resources takes precedence; otherwise the application's
			// dictionary indexer is used, which throws if the key is missing there as well.
			if (Resources != null && Resources.TryGetValue(key, out var value))
				return (Color)value;
			return (Color)Application.Current.Resources[key];
		}
	}
}
