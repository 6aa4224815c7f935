/*
 * Builds the data template for an article variant list row, where each cell stacks a bold article
 * number, a bold variant text and a one-unit separator line. The labels are bound to the item's
 * Artikelnummer and AuspraegungText properties, and the colors come from the application resource
 * dictionary.
 */
using Xamarin.Forms;

namespace belnetor.Mde.Next
{
    public partial class App : Application
    {
        private DataTemplate CreateArticleVariantTemplate()
        {
            // The factory runs for each cell the list creates, so every row gets its own views and
            // bindings; the resource lookups also happen then, so a missing key or a non-Color
            // value fails at that point.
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
                // The path is resolved against the cell's BindingContext, which is the list item
                // shown in that row.
                articleNumberLabel.SetBinding(Label.TextProperty, "Artikelnummer");

                var variantLabel = new Label
                {
                    FontSize = 16,
                    FontAttributes = FontAttributes.Bold,
                    TextColor = (Color)Resources["GrayDarker"],
                    LineBreakMode = LineBreakMode.TailTruncation
                };
                variantLabel.SetBinding(Label.TextProperty, "AuspraegungText");

                var separator = new BoxView
                {
                    BackgroundColor = (Color)Resources["BlueLight"],
                    HeightRequest = 1
                };

                // Zero spacing keeps the three children flush. The padding insets them by 16 on
                // the left and right and by 4 on the top and bottom, so the separator is inset by
                // 16 on each side as well.
                var layout = new StackLayout
                {
                    Spacing = 0,
                    Padding = new Thickness(16, 4)
                };
                layout.Children.Add(articleNumberLabel);
                layout.Children.Add(variantLabel);
                layout.Children.Add(separator);

                return new ViewCell { View = layout };
            });
        }
    }
}
