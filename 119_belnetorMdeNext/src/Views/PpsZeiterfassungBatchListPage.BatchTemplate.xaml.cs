/*
 * Builds the row template for the batch list, where each cell stacks a bold operation label and a
 * tail-truncated match-code label above a one-unit separator line. The labels are bound to
 * properties of the row's binding context. A tap anywhere on the stack runs that context's
 * ItemTappedCommand. Colors are looked up in the page resources first, then in the application
 * resources.
 */
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace belnetor.Mde.Next.Views
{
    public partial class PpsZeiterfassungBatchListPage : ContentPage
    {
        #region -------------------- Templates --------------------

        private DataTemplate CreateBatchItemTemplate()
        {
            // The factory runs for each realized cell, so every row gets its own labels and
            // gesture recognizer instead of sharing views.
            return new DataTemplate(() =>
            {
                var tapGesture = new TapGestureRecognizer();
                // Resolved against each row item, which must expose ItemTappedCommand; no command
                // parameter is bound.
                tapGesture.SetBinding(TapGestureRecognizer.CommandProperty, "ItemTappedCommand");

                var arbeitsgangLabel = new Label
                {
                    FontSize = 18,
                    HeightRequest = 24,
                    FontAttributes = FontAttributes.Bold,
                    TextColor = GetResourceColor("BlueDarkest"),
                    MinimumHeightRequest = 24,
                    HorizontalOptions = LayoutOptions.StartAndExpand
                };
                arbeitsgangLabel.SetBinding(Label.TextProperty, "Arbeitsgang");

                var matchcodeLabel = new Label
                {
                    HeightRequest = 24,
                    FontSize = 16,
                    FontAttributes = FontAttributes.Bold,
                    TextColor = GetResourceColor("GrayDarker"),
                    LineBreakMode = LineBreakMode.TailTruncation
                };
                matchcodeLabel.SetBinding(Label.TextProperty, "Matchcode");

                var separator = new BoxView
                {
                    BackgroundColor = GetResourceColor("BlueLight"),
                    HeightRequest = 1
                };

                var layout = new StackLayout
                {
                    Spacing = 4,
                    Padding = new Thickness(16, 4)
                };
                // Attaching the recognizer to the stack rather than one label makes the whole
                // padded row tappable.
                layout.GestureRecognizers.Add(tapGesture);
                layout.Children.Add(arbeitsgangLabel);
                layout.Children.Add(matchcodeLabel);
                layout.Children.Add(separator);

                return new ViewCell { View = layout };
            });
        }

        private Color GetResourceColor(string key)
        {
            // A key missing from both dictionaries makes the application lookup throw, and a
            // non-Color value fails the cast.
            if (Resources != null && Resources.TryGetValue(key, out var value))
                return (Color)value;
            return (Color)Application.Current.Resources[key];
        }

        #endregion
    }
}
