/*
 * Builds, in code, the list cell that shows the VerbundEnde row: a bold translated header, a
 * two-column grid with captions on top and the bound VENummer and Ladungstraeger values below, and
 * a thin divider. LoadDataTemplate assembles the view tree. Translate supplies localized text
 * bindings, and GetColor resolves named colors from the parentValues elements, falling back to
 * application-wide resources.
 */
using Xamarin.CommunityToolkit.Extensions;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace belnetor.Mde.Next.Views
{
	public partial class BelegPositionenPage : ContentPage
	{
		private sealed partial class VerbundEndeTemplateLoader
		{
			/// <summary>
			/// Each call builds a new ViewCell and view tree, so every list item gets its own
			/// controls.
			/// </summary>
			internal object LoadDataTemplate()
			{
				var cell = new ViewCell();

				var rootLayout = new StackLayout
				{
					Padding = new Thickness(16.0, 4.0),
					Spacing = 5.0
				};

				var headerLabel = new Label
				{
					FontSize = 18.0,
					FontAttributes = FontAttributes.Bold,
					TextColor = GetColor("BlueDarkest"),
					LineBreakMode = LineBreakMode.TailTruncation,
					MinimumHeightRequest = 24.0,
					HorizontalOptions = LayoutOptions.StartAndExpand
				};
				// The header text is a binding from TranslateExtension rather than a fixed string.
				headerLabel.SetBinding(Label.TextProperty, Translate("VerbundEnde"));
				rootLayout.Children.Add(headerLabel);

				var grid = new Grid
				{
					Margin = new Thickness(0.0, 0.0, 0.0, 0.0),
					RowSpacing = 0.0,
					HorizontalOptions = LayoutOptions.Start
				};
				// Column 0 is as wide as its content and column 1 takes the rest, so the
				// Ladungstraeger caption and value, set to EndAndExpand, line up on the right.
				grid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Auto });
				grid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Star });
				// Row 0 (18 units) holds the small captions and row 1 (22 units) holds the larger
				// values.
				grid.RowDefinitions.Add(new RowDefinition { Height = new GridLength(18.0) });
				grid.RowDefinitions.Add(new RowDefinition { Height = new GridLength(22.0) });

				var veNummerCaptionLayout = new StackLayout { Orientation = StackOrientation.Horizontal };
				Grid.SetRow(veNummerCaptionLayout, 0);
				Grid.SetColumn(veNummerCaptionLayout, 0);
				var veNummerCaptionLabel = new Label
				{
					FontSize = 12.0,
					TextColor = GetColor("GrayDarker")
				};
				Grid.SetRow(veNummerCaptionLabel, 0);
				Grid.SetColumn(veNummerCaptionLabel, 0);
				veNummerCaptionLabel.SetBinding(Label.TextProperty, Translate("CaptionVENummer"));
				veNummerCaptionLayout.Children.Add(veNummerCaptionLabel);
				grid.Children.Add(veNummerCaptionLayout);

				var ladungstraegerCaptionLayout = new StackLayout
				{
					Orientation = StackOrientation.Horizontal,
					HorizontalOptions = LayoutOptions.EndAndExpand
				};
				Grid.SetRow(ladungstraegerCaptionLayout, 0);
				Grid.SetColumn(ladungstraegerCaptionLayout, 1);
				var ladungstraegerCaptionLabel = new Label
				{
					FontSize = 12.0,
					TextColor = GetColor("GrayDarker")
				};
				ladungstraegerCaptionLabel.SetBinding(Label.TextProperty, Translate("Ladungstraeger"));
				ladungstraegerCaptionLayout.Children.Add(ladungstraegerCaptionLabel);
				grid.Children.Add(ladungstraegerCaptionLayout);

				var veNummerLayout = new StackLayout { Orientation = StackOrientation.Horizontal };
				Grid.SetRow(veNummerLayout, 1);
				Grid.SetColumn(veNummerLayout, 0);
				var veNummerLabel = new Label
				{
					FontSize = 16.0,
					TextColor = GetColor("GrayDarker")
				};
				// The plain binding path reads VENummer from the cell's BindingContext, which is
				// the list item.
				veNummerLabel.SetBinding(Label.TextProperty, new Binding("VENummer"));
				veNummerLayout.Children.Add(veNummerLabel);
				grid.Children.Add(veNummerLayout);

				var ladungstraegerLayout = new StackLayout
				{
					Orientation = StackOrientation.Horizontal,
					HorizontalOptions = LayoutOptions.EndAndExpand
				};
				Grid.SetRow(ladungstraegerLayout, 1);
				Grid.SetColumn(ladungstraegerLayout, 1);
				var ladungstraegerLabel = new Label
				{
					FontSize = 16.0,
					TextColor = GetColor("GrayDarker")
				};
				ladungstraegerLabel.SetBinding(Label.TextProperty, new Binding("Ladungstraeger"));
				ladungstraegerLayout.Children.Add(ladungstraegerLabel);
				grid.Children.Add(ladungstraegerLayout);

				rootLayout.Children.Add(grid);

				var divider = new BoxView
				{
					BackgroundColor = GetColor("BlueLight"),
					HeightRequest = 1.0
				};
				rootLayout.Children.Add(divider);

				cell.View = rootLayout;
				return cell;
			}

			private static BindingBase Translate(string key)
			{
				return ((IMarkupExtension<BindingBase>)new TranslateExtension { Text = key }).ProvideValue(null);
			}

			/// <summary>
			/// Entries in parentValues are searched in order, and the first VisualElement whose
			/// Resources contain the key wins. For example, a page defining "BlueDarkest" overrides
			/// the application's value. A value that is not a Color fails at the cast.
			/// </summary>
			private Color GetColor(string key)
			{
				if (parentValues != null)
				{
					foreach (var parent in parentValues)
					{
						// Entries that are not VisualElements, or that have no Resources, are
						// skipped.
						if (parent is VisualElement element && element.Resources != null && element.Resources.TryGetValue(key, out var value))
							return (Color)value;
					}
				}
				return (Color)Application.Current.Resources[key];
			}
		}
	}
}
