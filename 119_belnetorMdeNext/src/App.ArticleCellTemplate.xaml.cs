/*
 * Builds the list-cell template for articles. Each cell stacks a bold article-number label, a bold
 * matchcode label and a thin separator line, and takes its colors from the application's resource
 * dictionary.
 */
using Xamarin.Forms;

namespace belnetor.Mde.Next
{
    public partial class App : Application
    {
        private DataTemplate CreateArticleCellTemplate()
        {
            // The factory runs for each cell the list creates, so the resource lookups and
            // bindings below happen per cell rather than once when this method returns.
            return new DataTemplate(() =>
            {
                var articleNumberLabel = new Label
                {
                    FontSize = 18,
                    FontAttributes = FontAttributes.Bold,
                    TextColor = (Color)Resources["BlueDarkest"],
                    LineBreakMode = LineBreakMode.TailTruncation,
                    MinimumHeightRequest = 24,
                    HorizontalOptions = LayoutOptions.StartAndExpand
                };
                // The binding paths are strings resolved at runtime against each cell's list item.
                articleNumberLabel.SetBinding(Label.TextProperty, "Artikelnummer");

                var matchcodeLabel = new Label
                {
                    FontSize = 16,
                    FontAttributes = FontAttributes.Bold,
                    TextColor = (Color)Resources["GrayDarker"],
                    LineBreakMode = LineBreakMode.TailTruncation
                };
                matchcodeLabel.SetBinding(Label.TextProperty, "Matchcode");

                var separator = new BoxView
                {
                    BackgroundColor = (Color)Resources["BlueLight"],
                    HeightRequest = 1
                };

                // Zero spacing keeps the separator flush under the matchcode; the padding is 16
                // horizontally and 4 vertically.
                return new ViewCell
                {
                    View = new StackLayout
                    {
                        Spacing = 0,
                        Padding = new Thickness(16, 4),
                        Children =
                        {
                            articleNumberLabel,
                            matchcodeLabel,
                            separator
                        }
                    }
                };
            });
        }
    }
}
