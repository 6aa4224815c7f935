/*
 * Builds the list cell for the end-of-picking entry in code: a bold translated heading, a
 * two-column grid of translated captions above bound values, and a 1-unit-high separator.
 * LoadDataTemplate creates a new ViewCell and control tree on every call, so rows never share
 * controls. FindResource supplies the colors by searching the resource dictionaries in
 * parentValues before the application resources. Translate turns a text key into a binding through
 * TranslateExtension. The two values bind to VENummer and Ladungstraeger on each row's binding
 * context.
 */
using Xamarin.CommunityToolkit.Extensions;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace belnetor.Mde.Next.Views {

    public partial class MdeBelegInfoPage : global::Xamarin.Forms.ContentPage {

        private sealed partial class KommissionierungEndeTemplateLoader {

            internal object LoadDataTemplate() {
                // The cell stays empty until the finished layout is assigned to its View at the
                // end.
                var cell = new ViewCell();

                var root = new StackLayout {
                    Padding = new Thickness(16, 4),
                    Spacing = 5
                };

                var header = new Label {
                    FontSize = 18,
                    FontAttributes = FontAttributes.Bold,
                    TextColor = (Color)FindResource("BlueDarkest"),
                    LineBreakMode = LineBreakMode.TailTruncation,
                    MinimumHeightRequest = 24,
                    HorizontalOptions = LayoutOptions.StartAndExpand
                };
                // The heading is bound through the translation binding rather than set as literal
                // text.
                header.SetBinding(Label.TextProperty, Translate("KommissionierungEnde"));
                root.Children.Add(header);

                var grid = new Grid {
                    Margin = new Thickness(0, 0, 0, 0),
                    RowSpacing = 0,
                    HorizontalOptions = LayoutOptions.Start
                };
                // The Auto column takes the width of the VE number caption and value, and the Star
                // column fills the remaining width.
                grid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Auto });
                grid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Star });
                // Row heights are fixed: 18 units for the captions and 22 for the larger values,
                // so every cell has the same grid height.
                grid.RowDefinitions.Add(new RowDefinition { Height = new GridLength(18) });
                grid.RowDefinitions.Add(new RowDefinition { Height = new GridLength(22) });

                var veNummerCaptionStack = new StackLayout {
                    Orientation = StackOrientation.Horizontal
                };
                Grid.SetRow(veNummerCaptionStack, 0);
                Grid.SetColumn(veNummerCaptionStack, 0);
                var veNummerCaption = new Label {
                    FontSize = 12,
                    TextColor = (Color)FindResource("GrayDarker")
                };
                Grid.SetRow(veNummerCaption, 0);
                Grid.SetColumn(veNummerCaption, 0);
                veNummerCaption.SetBinding(Label.TextProperty, Translate("CaptionVENummer"));
                veNummerCaptionStack.Children.Add(veNummerCaption);
                grid.Children.Add(veNummerCaptionStack);

                // EndAndExpand right-aligns the load-carrier caption within the Star column, so it
                // lines up with its value below.
                var ladungstraegerCaptionStack = new StackLayout {
                    Orientation = StackOrientation.Horizontal,
                    HorizontalOptions = LayoutOptions.EndAndExpand
                };
                Grid.SetRow(ladungstraegerCaptionStack, 0);
                Grid.SetColumn(ladungstraegerCaptionStack, 1);
                var ladungstraegerCaption = new Label {
                    FontSize = 12,
                    TextColor = (Color)FindResource("GrayDarker")
                };
                ladungstraegerCaption.SetBinding(Label.TextProperty, Translate("Ladungstraeger"));
                ladungstraegerCaptionStack.Children.Add(ladungstraegerCaption);
                grid.Children.Add(ladungstraegerCaptionStack);

                var veNummerStack = new StackLayout {
                    Orientation = StackOrientation.Horizontal
                };
                Grid.SetRow(veNummerStack, 1);
                Grid.SetColumn(veNummerStack, 0);
                var veNummer = new Label {
                    FontSize = 16,
                    TextColor = (Color)FindResource("GrayDarker")
                };
                // The binding path is resolved against the binding context of the row that uses
                // this cell, not against the page.
                veNummer.SetBinding(Label.TextProperty, new Binding("VENummer"));
                veNummerStack.Children.Add(veNummer);
                grid.Children.Add(veNummerStack);

                var ladungstraegerStack = new StackLayout {
                    Orientation = StackOrientation.Horizontal,
                    HorizontalOptions = LayoutOptions.EndAndExpand
                };
                Grid.SetRow(ladungstraegerStack, 1);
                Grid.SetColumn(ladungstraegerStack, 1);
                var ladungstraeger = new Label {
                    FontSize = 16,
                    TextColor = (Color)FindResource("GrayDarker")
                };
                // This uses the same right-aligned Star column as its caption, so a long value
                // grows leftward from the right edge.
                ladungstraeger.SetBinding(Label.TextProperty, new Binding("Ladungstraeger"));
                ladungstraegerStack.Children.Add(ladungstraeger);
                grid.Children.Add(ladungstraegerStack);

                root.Children.Add(grid);

                // The separator's height of 1 draws a thin rule between entries in the list.
                var separator = new BoxView {
                    BackgroundColor = (Color)FindResource("BlueLight"),
                    HeightRequest = 1
                };
                root.Children.Add(separator);

                cell.View = root;
                return cell;
            }

            private static BindingBase Translate(string key) {
                // The extension is called directly because no XAML parser is involved, and no
                // service provider is passed to it.
                return ((IMarkupExtension<BindingBase>)new TranslateExtension { Text = key }).ProvideValue(null);
            }

            private object FindResource(string key) {
                // The search follows the order of parentValues and returns the first match,
                // skipping entries that are not VisualElements or have no Resources.
                foreach (var parent in parentValues) {
                    if (parent is VisualElement element && element.Resources != null && element.Resources.TryGetValue(key, out var value))
                        return value;
                }
                // If the key is missing here too, the dictionary indexer throws instead of
                // returning a default, and the caller's cast to Color expects a Color value.
                return Application.Current.Resources[key];
            }
        }
    }
}
