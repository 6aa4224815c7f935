using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace belnetor.Mde.Next.Views
{
    public partial class BelegPositiondetailsPage : TabbedPage
    {
        /// <summary>
        /// Builds the row cell for a stock list: a 25-unit icon column, a star column for the short
        /// name and an auto column for the stock figure, with a 1-unit divider below. Returns the
        /// ViewCell as object, so callers must cast it.
        /// </summary>
#if OTHER_VERSION // other version of LoadDataTemplate (built: BelegPositiondetailsPage.SeriennummerCell)
        static object LoadDataTemplate()
        {
            var iconLagerbestand = new Label
            {
                StyleId = "iconLagerbestand",
                TextColor = (Color)Application.Current!.Resources["BlueDarkest"],
                FontSize = 24,
                FontFamily = "MaterialIcons",
                HorizontalOptions = LayoutOptions.FillAndExpand,
                HorizontalTextAlignment = TextAlignment.End,
            };
            iconLagerbestand.SetBinding(Label.TextProperty, "IconCode");
            // The warning icon shows only when IstSperrlager is true. Otherwise its 25-unit column
            // stays reserved but empty, so names stay aligned across rows.
            iconLagerbestand.SetBinding(VisualElement.IsVisibleProperty, "IstSperrlager");

            // TailTruncation keeps long names inside the single 22-unit row instead of wrapping
            // into a second line that the fixed row height would clip.
            var kurzbezeichnung = new Label
            {
                TextColor = (Color)Application.Current!.Resources["BlueDarkest"],
                FontSize = 18,
                LineBreakMode = LineBreakMode.TailTruncation,
                HorizontalOptions = LayoutOptions.FillAndExpand,
            };
            kurzbezeichnung.SetBinding(Label.TextProperty, "Kurzbezeichnung");

            // NoWrap keeps the stock figure on one line. Its Auto column is measured first and
            // takes space from the name column.
            var bestandDisplay = new Label
            {
                TextColor = (Color)Application.Current!.Resources["BlueDarkest"],
                FontSize = 16,
                LineBreakMode = LineBreakMode.NoWrap,
                HorizontalOptions = LayoutOptions.FillAndExpand,
                HorizontalTextAlignment = TextAlignment.End,
            };
            bestandDisplay.SetBinding(Label.TextProperty, "BestandDisplay");

            var listItem = new StackLayout
            {
                Orientation = StackOrientation.Vertical,
                Padding = new Thickness(0),
                Margin = new Thickness(0),
                Children =
                {
                     new StackLayout
                     {
                        HorizontalOptions = LayoutOptions.FillAndExpand,
                        Children =
                        {
                            new Grid
                            {
                                // With CenterAndExpand the grid is sized to its content and
                                // centred, so the star column does not necessarily take the full
                                // row width.
                                HorizontalOptions = LayoutOptions.CenterAndExpand,
                                Padding = new Thickness(10, 8, 20, 6),
                                Margin = new Thickness(0),
                                ColumnDefinitions =
                                {
                                    new ColumnDefinition { Width = new GridLength(25) },
                                    new ColumnDefinition { Width = new GridLength(1, GridUnitType.Star) },
                                    new ColumnDefinition { Width = GridLength.Auto },
                                },
                                RowDefinitions =
                                {
                                    new RowDefinition { Height = new GridLength(22) },
                                },
                                Children =
                                {
                                    { iconLagerbestand, 0, 0 },
                                    { kurzbezeichnung, 1, 0 },
                                    { bestandDisplay, 2, 0 },
                                }
                            }
                        }
                    }
                }
            };
            // ShowListItem hides only the content; the divider BoxView sits outside listItem and
            // stays visible for hidden rows.
            listItem.SetBinding(VisualElement.IsVisibleProperty, "ShowListItem");

            // Spacing 0 on both stacks keeps the divider directly under the row with no gap.
            return new ViewCell
            {
                View = new StackLayout
                {
                    Spacing = 0,
                    Children =
                     {
                         new StackLayout
                         {
                             Spacing = 0,
                             Children =
                             {
                                 listItem
                             }
                         },

                        new BoxView
                        {
                            BackgroundColor = (Color)Application.Current!.Resources["BlueLight"],
                            HeightRequest = 1,
                            Margin = new Thickness(10,0),
                        }
                    }
                }
            };
        }
#endif
    }
}
