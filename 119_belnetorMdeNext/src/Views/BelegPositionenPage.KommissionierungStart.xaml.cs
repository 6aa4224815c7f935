/*
 * Builds the row template for a commissioning-start header: a bold, tail-truncated title bound to
 * translated text and a one-unit-high divider, stacked in a ViewCell. Colors come from the page's
 * resources first, falling back to the application's resources.
 */
using Xamarin.CommunityToolkit.Extensions;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace belnetor.Mde.Next.Views
{
    public partial class BelegPositionenPage : Xamarin.Forms.ContentPage
    {
        private DataTemplate CreateKommissionierungStartTemplate()
        {
            // The factory lambda runs for each cell the template creates, so every row gets its
            // own layout, label and divider.
            return new DataTemplate(() =>
            {
                var layout = new StackLayout
                {
                    Padding = new Thickness(16d, 4d),
                    Spacing = 5d
                };

                var label = new Label
                {
                    FontSize = 18d,
                    FontAttributes = FontAttributes.Bold,
                    TextColor = GetColorResource("BlueDarkest"),
                    LineBreakMode = LineBreakMode.TailTruncation,
                    MinimumHeightRequest = 24d,
                    HorizontalOptions = LayoutOptions.StartAndExpand
                };
                // ProvideValue is called without a service provider, and its result is applied as
                // the label's text binding.
                label.SetBinding(Label.TextProperty, new TranslateExtension { Text = "KommissionierungStart" }.ProvideValue(null));
                layout.Children.Add(label);

                var divider = new BoxView
                {
                    BackgroundColor = GetColorResource("BlueLight"),
                    HeightRequest = 1d
                };
                layout.Children.Add(divider);

                return new ViewCell { View = layout };
            });
        }

        private Color GetColorResource(string key)
        {
            // A key on the page overrides the application-wide one, and either cast fails if the
            // stored value is not a Color.
            if (Resources != null && Resources.TryGetValue(key, out var value))
                return (Color)value;
            return (Color)Application.Current.Resources[key];
        }
    }
}
