/*
 * Builds the row template for a list of workplaces, in which each cell stacks two bound labels
 * above a one-unit separator line. The colours are read from the application's resource dictionary
 * when each cell is built, so the keys used here must exist by then.
 */
using Xamarin.Forms;

namespace belnetor.Mde.Next
{
    public partial class App
    {
        /// <summary>
        /// Erzeugt die Vorlage für einen Arbeitsplatz in einer Liste.
        /// </summary>
        private DataTemplate CreateArbeitsplatzTemplate()
        {
            // The factory runs for each cell the list creates, so each row gets its own views and
            // its own resource lookups.
            return new DataTemplate(() =>
            {
                var arbeitsplatz = new Label
                {
                    FontSize = 18d,
                    FontAttributes = FontAttributes.Bold,
                    TextColor = (Color)Resources["BlueDarkest"],
                    LineBreakMode = LineBreakMode.TailTruncation,
                    MinimumHeightRequest = 24d,
                    HorizontalOptions = LayoutOptions.StartAndExpand,
                };
                // Binds to the Arbeitsplatz property of the row's data item.
                arbeitsplatz.SetBinding(Label.TextProperty, "Arbeitsplatz");

                var matchcode = new Label
                {
                    FontSize = 16d,
                    FontAttributes = FontAttributes.Bold,
                    TextColor = (Color)Resources["GrayDarker"],
                    LineBreakMode = LineBreakMode.TailTruncation,
                };
                matchcode.SetBinding(Label.TextProperty, "Matchcode");

                // A one-unit-high box used as a horizontal divider line.
                var separator = new BoxView
                {
                    BackgroundColor = (Color)Resources["BlueLight"],
                    HeightRequest = 1d,
                };

                // The bottom padding is zero so the separator sits on the cell's lower edge, and
                // zero spacing keeps the labels and the line flush.
                return new ViewCell
                {
                    View = new StackLayout
                    {
                        Padding = new Thickness(16d, 8d, 16d, 0d),
                        Spacing = 0d,
                        Children =
                        {
                            arbeitsplatz,
                            matchcode,
                            separator,
                        },
                    },
                };
            });
        }
    }
}
