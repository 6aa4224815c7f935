/*
 * Builds the row template for a list of stock items. A DataTemplate factory creates, for each
 * cell, a vertical stack of four text rows and a thin separator line. Each label's text comes from
 * a named property of the row's binding context. Colors are read by key from the application's
 * Resources, so those keys must be present when cells are created.
 */
using Xamarin.Forms;

namespace belnetor.Mde.Next
{
    public partial class App : Application
    {
        DataTemplate CreateBestandItemTemplate()
        {
            // The factory runs for every cell the list creates, so each row gets its own views and
            // reads Resources at that moment.
            return new DataTemplate(() =>
            {
                // MinimumHeightRequest keeps the title row at least 24 high even when its bound
                // text is empty.
                var versandeinheitLabel = new Label
                {
                    FontSize = 18,
                    FontAttributes = FontAttributes.Bold,
                    TextColor = (Color)Resources["BlueDarkest"],
                    LineBreakMode = LineBreakMode.TailTruncation,
                    MinimumHeightRequest = 24,
                    HorizontalOptions = LayoutOptions.StartAndExpand
                };
                // Binding paths are plain strings: a misspelled property yields empty text instead
                // of a compile or runtime error.
                versandeinheitLabel.SetBinding(Label.TextProperty, "VersandeinheitDisplay");

                var matchcodeLabel = new Label
                {
                    FontSize = 16,
                    FontAttributes = FontAttributes.Bold,
                    TextColor = (Color)Resources["GrayDarker"],
                    LineBreakMode = LineBreakMode.TailTruncation
                };
                matchcodeLabel.SetBinding(Label.TextProperty, "Matchcode");

                var auspraegungLabel = new Label
                {
                    FontSize = 16,
                    FontAttributes = FontAttributes.Bold,
                    TextColor = (Color)Resources["GrayDarker"],
                    LineBreakMode = LineBreakMode.TailTruncation
                };
                auspraegungLabel.SetBinding(Label.TextProperty, "AuspraegungText");

                var bestandLabel = new Label
                {
                    FontSize = 16,
                    TextColor = (Color)Resources["GrayDarker"]
                };
                bestandLabel.SetBinding(Label.TextProperty, "BestandDisplay");

                var mengeneinheitLabel = new Label
                {
                    FontSize = 16,
                    TextColor = (Color)Resources["GrayDarker"]
                };
                mengeneinheitLabel.SetBinding(Label.TextProperty, "Mengeneinheit");

                // Quantity and unit share one horizontal row, so the unit appears directly right
                // of the number.
                var bestandLayout = new StackLayout
                {
                    Orientation = StackOrientation.Horizontal
                };
                bestandLayout.Children.Add(bestandLabel);
                bestandLayout.Children.Add(mengeneinheitLabel);

                var separator = new BoxView
                {
                    BackgroundColor = (Color)Resources["BlueLight"],
                    HeightRequest = 1
                };

                // Spacing 0 stacks the rows tightly; Thickness(16, 4) gives 16 left and right and
                // 4 top and bottom.
                var layout = new StackLayout
                {
                    Spacing = 0,
                    Padding = new Thickness(16, 4)
                };
                layout.Children.Add(versandeinheitLabel);
                layout.Children.Add(matchcodeLabel);
                layout.Children.Add(auspraegungLabel);
                layout.Children.Add(bestandLayout);
                // Added last and inside the padding, the separator is inset 16 on each side.
                layout.Children.Add(separator);

                return new ViewCell { View = layout };
            });
        }
    }
}
