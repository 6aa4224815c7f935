/*
 * Builds the list-cell template that shows each item's Caption as a bold, truncated label on a
 * light blue strip, looking up its colors by key in the page's resources first and then the
 * application's.
 */
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

using belnetor.Mde.Next.Controls;
using belnetor.Mde.Next.ViewModels;

namespace belnetor.Mde.Next.Views
{
    public partial class BelegPositionenPage : ContentPage
    {
        private DataTemplate CreateCaptionTemplate()
        {
            // The factory runs for each cell the list creates, so every cell gets its own label
            // and layout bound to the item it shows.
            return new DataTemplate(() =>
            {
                var caption = new Label
                {
                    Margin = new Thickness(5),
                    FontSize = 18,
                    FontAttributes = FontAttributes.Bold,
                    TextColor = GetResourceColor("BlueDarkest"),
                    LineBreakMode = LineBreakMode.TailTruncation,
                    MinimumHeightRequest = 24,
                    HorizontalOptions = LayoutOptions.StartAndExpand
                };
                caption.SetBinding(Label.TextProperty, "Caption");

                var layout = new StackLayout
                {
                    HorizontalOptions = LayoutOptions.FillAndExpand,
                    BackgroundColor = GetResourceColor("BlueLight")
                };
                layout.Children.Add(caption);

                return new ViewCell { View = layout };
            });
        }

        private Color GetResourceColor(string key)
        {
            // Page resources win over application resources for the same key; a value that is not
            // a Color makes the cast throw.
            if (Resources != null && Resources.TryGetValue(key, out var value))
                return (Color)value;

            if (Application.Current?.Resources != null && Application.Current.Resources.TryGetValue(key, out value))
                return (Color)value;

            // When neither dictionary holds the key, Color.Default leaves the platform's default
            // color in place.
            return Color.Default;
        }
    }
}
