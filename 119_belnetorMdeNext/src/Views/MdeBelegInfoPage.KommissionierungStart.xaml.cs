/*
 * Builds the header cell for the start of picking: a bold title bound to a translated text, above
 * a thin divider line. Both colors are looked up by key, first in the page's own resources and
 * then in the application's.
 */
using Xamarin.CommunityToolkit.Extensions;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace belnetor.Mde.Next.Views
{
    public partial class MdeBelegInfoPage : ContentPage
    {
        private ViewCell CreateKommissionierungStartCell()
        {
            var titleLabel = new Label
            {
                FontSize = 18d,
                FontAttributes = FontAttributes.Bold,
                TextColor = (Color)GetStaticResource("BlueDarkest"),
                LineBreakMode = LineBreakMode.TailTruncation,
                MinimumHeightRequest = 24d,
                HorizontalOptions = LayoutOptions.StartAndExpand
            };
            // The translation extension's provided value is used as the text binding, so the title
            // shows the translated text for this key.
            titleLabel.SetBinding(Label.TextProperty, new TranslateExtension { Text = "KommissionierungStart" }.ProvideValue(null));

            var divider = new BoxView
            {
                BackgroundColor = (Color)GetStaticResource("BlueLight"),
                HeightRequest = 1d
            };

            var layout = new StackLayout
            {
                Padding = new Thickness(16d, 4d),
                Spacing = 5d
            };
            layout.Children.Add(titleLabel);
            layout.Children.Add(divider);

            return new ViewCell { View = layout };
        }

        private object GetStaticResource(string key)
        {
            // A key defined on the page wins over the application-wide one. A key missing from
            // both makes the application dictionary's indexer throw.
            if (Resources != null && Resources.TryGetValue(key, out var value))
            {
                return value;
            }

            return Application.Current.Resources[key];
        }
    }
}
