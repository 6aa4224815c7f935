/*
 * Builds, in code rather than XAML, the list cell that shows one article row on the multi-select
 * page. Each call creates fresh labels and layouts, so every cell owns its own controls. The
 * bindings expect a context that holds the article under Item and exposes SelectionIconCode and
 * SelectionColor itself, so selection state sits on that wrapper, not on the article.
 */
using Rg.Plugins.Popup.Services;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;
using belnetor.Mde.Next.Data;

namespace belnetor.Mde.Next.Views
{
    public partial class ArtikelMultiSelectPage : ContentPage
    {

        #region LoadTemplate

        /// <summary>
        /// Returning object fits the Func&lt;object&gt; factory a Xamarin.Forms DataTemplate
        /// accepts. Colors are read from the application resources, and the ResourceDictionary
        /// indexer throws if a key such as BlueDarkest is missing.
        /// </summary>
        private object LoadDataTemplate()
        {
            // Artikelnummer
            var artikelnummerLabel = new Label
            {
                TextColor = (Color)Application.Current.Resources["BlueDarkest"],
                FontSize = 18,
                FontAttributes = FontAttributes.Bold,
                LineBreakMode = LineBreakMode.TailTruncation,
                MinimumHeightRequest = 24,
                HorizontalOptions = LayoutOptions.StartAndExpand
            };
            artikelnummerLabel.SetBinding(Label.TextProperty, "Item.Artikelnummer");

            // Selection icon
            var iconLabel = new Label
            {
                StyleId = "icon",
                FontFamily = "MaterialIcons",
                FontSize = 24,
                VerticalOptions = LayoutOptions.Center,
                HorizontalOptions = LayoutOptions.End
            };
            // This label uses the MaterialIcons font, so the bound SelectionIconCode value is
            // drawn as a glyph of that font, not as readable text.
            iconLabel.SetBinding(Label.TextProperty, "SelectionIconCode");
            // Both icon bindings point at the wrapper, not at Item, so a selection change only has
            // to be raised on the wrapper.
            iconLabel.SetBinding(Label.TextColorProperty, "SelectionColor");

            // Matchcode
            var matchcodeLabel = new Label { TextColor = (Color)Application.Current.Resources["GrayDarker"], FontSize = 16, FontAttributes = FontAttributes.Bold, LineBreakMode = LineBreakMode.TailTruncation, };
            matchcodeLabel.SetBinding(Label.TextProperty, "Item.Matchcode");

            // Auspraegung
            var auspraegungLabel = new Label { TextColor = (Color)Application.Current.Resources["GrayDarker"], FontSize = 16, FontAttributes = FontAttributes.Bold, LineBreakMode = LineBreakMode.TailTruncation, };
            auspraegungLabel.SetBinding(Label.TextProperty, "Item.AuspraegungText");

            // Bestand (+ ME)
            var bestandLabel = new Label { TextColor = (Color)Application.Current.Resources["GrayDarker"], FontSize = 16 };
            // Stock and unit are separate labels in one horizontal row, so the unit follows the
            // stock text with the layout's default spacing and is not formatted into one string.
            bestandLabel.SetBinding(Label.TextProperty, "Item.BestandDisplay");
            var mengeneinheitLabel = new Label { TextColor = (Color)Application.Current.Resources["GrayDarker"], FontSize = 16 };
            mengeneinheitLabel.SetBinding(Label.TextProperty, "Item.Mengeneinheit");

            // The outer stack has zero spacing, so its rows sit flush. The padding is 16
            // horizontally and 4 vertically, and the 1-unit BoxView at the end draws the line
            // between cells.
            return new ViewCell
            {
                View = new StackLayout
                {
                    Padding = new Thickness(16, 4),
                    Spacing = 0,

                    Children =
                    {

                        new StackLayout
                        {
                            // Because the article number expands from the start, it takes the free
                            // width and pushes the icon to the right end, and long numbers are
                            // truncated at the tail.
                            Orientation = StackOrientation.Horizontal,
                            
                            Children =
                            {
                                artikelnummerLabel,
                                iconLabel
                            }
                        },


                        matchcodeLabel,

                        auspraegungLabel,


                        new StackLayout
                        {
                            Orientation = StackOrientation.Horizontal,

                            Children =
                            {
                                bestandLabel,
                                mengeneinheitLabel
                            }
                        },

                        // Separator
                        new BoxView
                        {
                            BackgroundColor = (Color)Application.Current.Resources["BlueLight"],
                            HeightRequest = 1
                        },
                    }
                }
            };
        }

        #endregion
    }
}
