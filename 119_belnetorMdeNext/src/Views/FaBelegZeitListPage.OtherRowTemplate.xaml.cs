using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace belnetor.Mde.Next.Views {
    
    
    public partial class FaBelegZeitListPage : ContentPage {
        
        /// <summary>
        /// Builds one list row; returns object so it can serve as the factory of a DataTemplate,
        /// and each call yields a fresh ViewCell with its own labels.
        /// </summary>
#if OTHER_VERSION // other version of LoadDataTemplate (built: FaBelegZeitListPage.RowTemplate)
        private object LoadDataTemplate() {
            var belIdLabel = new Label {
                FontSize = 18d,
                HeightRequest = 24d,
                FontAttributes = FontAttributes.Bold,
                TextColor = FindColor("BlueDarkest"),
                MinimumHeightRequest = 24d,
                HorizontalOptions = LayoutOptions.StartAndExpand
            };
            belIdLabel.SetBinding(Label.TextProperty, "BelId");

            var artikelnummerLabel = new Label {
                HeightRequest = 24d,
                FontSize = 16d,
                FontAttributes = FontAttributes.Bold,
                TextColor = FindColor("GrayDarker"),
                LineBreakMode = LineBreakMode.TailTruncation
            };
            artikelnummerLabel.SetBinding(Label.TextProperty, "Artikelnummer");

            var matchcodeLabel = new Label {
                HeightRequest = 24d,
                FontSize = 16d,
                FontAttributes = FontAttributes.Bold,
                TextColor = FindColor("GrayDarker"),
                LineBreakMode = LineBreakMode.TailTruncation
            };
            matchcodeLabel.SetBinding(Label.TextProperty, "Matchcode");

            var separator = new BoxView {
                BackgroundColor = FindColor("BlueLight"),
                HeightRequest = 1d
            };

            var stack = new StackLayout {
                Spacing = 4d,
                Padding = new Thickness(16d, 4d)
            };
            stack.Children.Add(belIdLabel);
            stack.Children.Add(artikelnummerLabel);
            stack.Children.Add(matchcodeLabel);
            // Separator goes last so it draws under the row's text.
            stack.Children.Add(separator);

            return new ViewCell { View = stack };
        }
#endif

        /// <summary>
        /// Page resources win over application resources; a key missing from both throws, and a
        /// non-Color value fails the cast.
        /// </summary>
        private Color FindColor(string key) {
            if (Resources != null && Resources.TryGetValue(key, out var value))
                return (Color)value;
            return (Color)Application.Current.Resources[key];
        }
    }
}
