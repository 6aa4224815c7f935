/*
 * Builds, in code, the list cell that shows one online-production item. LoadDataTemplate stacks a
 * header, description lines, a quantity and storage-place grid and a divider inside a ViewCell.
 * Fixed captions come from translation bindings, and item values come from bindings on the cell's
 * BindingContext. Colours and the converter are fetched through FindResource, which looks in the
 * parentValues elements first and then in the application resources.
 */
using Xamarin.CommunityToolkit.Extensions;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace belnetor.Mde.Next.Views
{
    public partial class BelegPositionenPage : ContentPage
    {
        private sealed partial class OnlineProduktionTemplateLoader
        {
            internal object LoadDataTemplate()
            {
                // Each call creates a new ViewCell with its own control tree, so every row that
                // uses the template gets separate labels.
                var viewCell = new ViewCell();

                // The outer row has no padding, margin or spacing, so all visible insets come from
                // contentLayout.
                var outerLayout = new StackLayout
                {
                    Orientation = StackOrientation.Horizontal,
                    Padding = new Thickness(0),
                    Margin = new Thickness(0),
                    Spacing = 0
                };

                // The padding is 6 on the left, 4 at the top and bottom, and 16 on the right.
                // FillAndExpand lets the column take the whole row width.
                var contentLayout = new StackLayout
                {
                    Padding = new Thickness(6, 4, 16, 4),
                    Spacing = 5,
                    HorizontalOptions = LayoutOptions.FillAndExpand
                };

                var headerLayout = new StackLayout { Orientation = StackOrientation.Horizontal };

                // The caption uses StartAndExpand and the article number uses EndAndExpand, so
                // they sit at opposite ends of the header. Both truncate at the tail rather than
                // wrap.
                var lblCaption = new Label
                {
                    FontSize = 18,
                    FontAttributes = FontAttributes.Bold,
                    TextColor = (Color)FindResource("BlueDarkest"),
                    LineBreakMode = LineBreakMode.TailTruncation,
                    MinimumHeightRequest = 24,
                    HorizontalOptions = LayoutOptions.StartAndExpand
                };
                // The caption text comes from a translation key, not from the item; only the
                // article number beside it is item data.
                lblCaption.SetBinding(Label.TextProperty, Translate("CaptionFertigungsartikel"));
                headerLayout.Children.Add(lblCaption);

                var lblArtikelnummer = new Label
                {
                    FontSize = 18,
                    FontAttributes = FontAttributes.Bold,
                    TextColor = (Color)FindResource("BlueDarkest"),
                    LineBreakMode = LineBreakMode.TailTruncation,
                    MinimumHeightRequest = 24,
                    HorizontalOptions = LayoutOptions.EndAndExpand
                };
                lblArtikelnummer.SetBinding(Label.TextProperty, "Artikelnummer");
                headerLayout.Children.Add(lblArtikelnummer);

                contentLayout.Children.Add(headerLayout);

                var lblBezeichnung1 = new Label
                {
                    FontSize = 16,
                    FontAttributes = FontAttributes.Bold,
                    TextColor = (Color)FindResource("GrayDarker"),
                    LineBreakMode = LineBreakMode.TailTruncation
                };
                lblBezeichnung1.SetBinding(Label.TextProperty, "Bezeichnung1");
                contentLayout.Children.Add(lblBezeichnung1);

                // The order of the Add calls sets the vertical order of the lines. These three
                // optional lines come directly after Bezeichnung1.
                contentLayout.Children.Add(CreateOptionalLabel("AuspraegungText", 16, FontAttributes.Bold));
                contentLayout.Children.Add(CreateOptionalLabel("Bezeichnung3", 16, FontAttributes.None));
                contentLayout.Children.Add(CreateOptionalLabel("Bezeichnung4", 16, FontAttributes.None));

                // The grid is a two-by-two table with captions in row 0 and values in row 1.
                // Column 0 sizes to its content and column 1 takes the rest.
                var grid = new Grid
                {
                    Margin = new Thickness(0, 0, 0, 0),
                    RowSpacing = 0,
                    HorizontalOptions = LayoutOptions.Start
                };
                grid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Auto });
                grid.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(1, GridUnitType.Star) });
                // The fixed row heights of 18 and 22 fit the caption font size of 12 and the value
                // font size of 16.
                grid.RowDefinitions.Add(new RowDefinition { Height = new GridLength(18) });
                grid.RowDefinitions.Add(new RowDefinition { Height = new GridLength(22) });

                var mengeCaptionLayout = new StackLayout { Orientation = StackOrientation.Horizontal };
                var lblMengeCaption = new Label
                {
                    FontSize = 12,
                    TextColor = (Color)FindResource("GrayDarker")
                };
                lblMengeCaption.SetBinding(Label.TextProperty, Translate("CaptionMenge"));
                mengeCaptionLayout.Children.Add(lblMengeCaption);
                grid.Children.Add(mengeCaptionLayout, 0, 0);

                var lagerplatzCaptionLayout = new StackLayout
                {
                    Orientation = StackOrientation.Horizontal,
                    HorizontalOptions = LayoutOptions.EndAndExpand
                };
                var lblLagerplatzCaption = new Label
                {
                    FontSize = 12,
                    TextColor = (Color)FindResource("GrayDarker")
                };
                lblLagerplatzCaption.SetBinding(Label.TextProperty, Translate("CaptionLagerplatz"));
                lagerplatzCaptionLayout.Children.Add(lblLagerplatzCaption);
                grid.Children.Add(lagerplatzCaptionLayout, 1, 0);

                // The quantity and its unit sit side by side in one horizontal layout, so the unit
                // follows the number directly.
                var mengeLayout = new StackLayout { Orientation = StackOrientation.Horizontal };
                var lblMengeText = new Label
                {
                    FontSize = 16,
                    TextColor = (Color)FindResource("GrayDarker")
                };
                lblMengeText.SetBinding(Label.TextProperty, "Menge");
                mengeLayout.Children.Add(lblMengeText);
                var lblMengeEinheit = new Label
                {
                    FontSize = 16,
                    TextColor = (Color)FindResource("GrayDarker")
                };
                lblMengeEinheit.SetBinding(Label.TextProperty, "Mengeneinheit");
                mengeLayout.Children.Add(lblMengeEinheit);
                grid.Children.Add(mengeLayout, 0, 1);

                // EndAndExpand pushes the storage place toward the right edge of the star column.
                var lagerplatzLayout = new StackLayout
                {
                    Orientation = StackOrientation.Horizontal,
                    HorizontalOptions = LayoutOptions.EndAndExpand
                };
                var lblLagerplatz = new Label
                {
                    FontSize = 16,
                    TextColor = (Color)FindResource("GrayDarker")
                };
                lblLagerplatz.SetBinding(Label.TextProperty, "Lagerplatz");
                lagerplatzLayout.Children.Add(lblLagerplatz);
                grid.Children.Add(lagerplatzLayout, 1, 1);

                contentLayout.Children.Add(grid);

                // These smaller 12-point optional lines appear below the grid. Like the ones
                // above, they are hidden when their value is empty.
                contentLayout.Children.Add(CreateOptionalLabel("Bezeichnung5", 12, FontAttributes.None));
                contentLayout.Children.Add(CreateOptionalLabel("Bezeichnung6", 12, FontAttributes.None));
                contentLayout.Children.Add(CreateOptionalLabel("Bezeichnung7", 12, FontAttributes.None));

                // The one-unit-high line at the bottom of the cell separates it from the next row.
                var divider = new BoxView
                {
                    BackgroundColor = (Color)FindResource("BlueLight"),
                    HeightRequest = 1,
                    Margin = new Thickness(0)
                };
                contentLayout.Children.Add(divider);

                outerLayout.Children.Add(contentLayout);
                viewCell.View = outerLayout;
                return viewCell;
            }

            /// <summary>
            /// Text and IsVisible are both bound to the same path. IsNotNullOrEmptyConverter hides
            /// the label when the value is null or empty, so an unused line is not shown.
            /// </summary>
            private Label CreateOptionalLabel(string path, double fontSize, FontAttributes attributes)
            {
                var label = new Label
                {
                    FontSize = fontSize,
                    FontAttributes = attributes,
                    TextColor = (Color)FindResource("GrayDarker"),
                    LineBreakMode = LineBreakMode.TailTruncation
                };
                label.SetBinding(Label.TextProperty, path);
                label.SetBinding(VisualElement.IsVisibleProperty,
                    new Binding(path, converter: (IValueConverter)FindResource("IsNotNullOrEmptyConverter")));
                return label;
            }

            private static BindingBase Translate(string key)
            {
                // The extension is cast to IMarkupExtension<BindingBase> to get a typed binding
                // for the key. The service provider is null because there is no XAML parsing
                // context here.
                return ((IMarkupExtension<BindingBase>)new TranslateExtension { Text = key }).ProvideValue(null);
            }

            /// <summary>
            /// The elements in parentValues are checked in order, and the first VisualElement whose
            /// own Resources contain the key wins. Elements that are not VisualElements are
            /// skipped. If none matches, or parentValues is null, the key is read from
            /// Application.Current.Resources.
            /// </summary>
            private object FindResource(string key)
            {
                if (parentValues != null)
                {
                    foreach (var parent in parentValues)
                    {
                        if (parent is VisualElement element && element.Resources.TryGetValue(key, out var value))
                            return value;
                    }
                }
                return Application.Current.Resources[key];
            }
        }
    }
}
