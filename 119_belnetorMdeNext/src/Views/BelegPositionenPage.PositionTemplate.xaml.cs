/*
 * Builds the row template for a list: every row shows a bold header line pairing a translated
 * caption with the item's Artikelnummer, then up to seven description lines and a thin separator.
 * Colours and a visibility converter are read from the application's resource dictionary each time
 * a row is created, so those keys must exist or the cast or lookup throws. Lines bound to optional
 * item properties collapse when their value is null or empty.
 */
using System;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;
using Xamarin.CommunityToolkit.Extensions;

namespace belnetor.Mde.Next.Views 
{
	public partial class BelegPositionenPage : ContentPage
    {
        /// <summary>
        /// The factory lambda runs once for every cell the list creates, so each row gets its own
        /// set of labels and bindings rather than sharing controls.
        /// </summary>
        private DataTemplate PositionDataTemplate()
        {
            return new DataTemplate(() =>
            {
                Label labelCaption = new Label
                {
                    FontSize = 18,
                    FontAttributes = FontAttributes.Bold,
                    TextColor = (Color)App.Current.Resources["BlueDarkest"],
                    LineBreakMode = LineBreakMode.TailTruncation,
                    MinimumHeightRequest = 24,
                    HorizontalOptions = LayoutOptions.StartAndExpand,
                };
                // The extension's result is a binding, so the caption follows the translated text
                // for this key rather than a property of the bound item.
                labelCaption.SetBinding(Label.TextProperty, new TranslateExtension { Text = "CaptionOnlineProdEnd" }.ProvideValue(null));

                Label labelValue = new Label
                {
                    FontSize = 18,
                    FontAttributes = FontAttributes.Bold,
                    TextColor = (Color)App.Current.Resources["BlueDarkest"],
                    LineBreakMode = LineBreakMode.TailTruncation,
                    MinimumHeightRequest = 24,
                    HorizontalOptions = LayoutOptions.EndAndExpand,
                };
                // With the caption set to StartAndExpand and this label set to EndAndExpand, the
                // caption sits at the left and the article number at the right of the same row,
                // each truncated at the tail if space runs out.
                labelValue.SetBinding(Label.TextProperty, "Artikelnummer");

                StackLayout stackLayoutLine1 = new StackLayout
                {
                    Orientation = StackOrientation.Horizontal,
                    Children =
                    {
                        labelCaption,
                        labelValue
                    }
                };

                // This first description line has no visibility binding, so it keeps its place
                // even when Bezeichnung1 is empty, unlike the lines below it.
                Label labelValue2 = new Label { FontSize = 16, FontAttributes = FontAttributes.Bold, TextColor = (Color)App.Current.Resources["GrayDarker"], LineBreakMode = LineBreakMode.TailTruncation };
                labelValue2.SetBinding(Label.TextProperty, "Bezeichnung1");

                Label labelValue2b = new Label { FontSize = 16, FontAttributes = FontAttributes.Bold, TextColor = (Color)App.Current.Resources["GrayDarker"], LineBreakMode = LineBreakMode.TailTruncation };
                labelValue2b.SetBinding(Label.TextProperty, "AuspraegungText");
                // Visibility is bound to the same path through the converter, so a null or empty
                // value hides the label and leaves no blank gap in the column's spacing of 5.
                labelValue2b.SetBinding(Label.IsVisibleProperty, new Binding { Converter = (IValueConverter)App.Current.Resources["IsNotNullOrEmptyConverter"], Path = "AuspraegungText" });

                Label labelValue3 = new Label { FontSize = 16, TextColor = (Color)App.Current.Resources["GrayDarker"], LineBreakMode = LineBreakMode.TailTruncation };
                labelValue3.SetBinding(Label.TextProperty, "Bezeichnung3");
                labelValue3.SetBinding(Label.IsVisibleProperty, new Binding { Converter = (IValueConverter)App.Current.Resources["IsNotNullOrEmptyConverter"], Path = "Bezeichnung3" });

                Label labelValue4 = new Label { FontSize = 16, TextColor = (Color)App.Current.Resources["GrayDarker"], LineBreakMode = LineBreakMode.TailTruncation };
                labelValue4.SetBinding(Label.TextProperty, "Bezeichnung4");
                labelValue4.SetBinding(Label.IsVisibleProperty, new Binding { Converter = (IValueConverter)App.Current.Resources["IsNotNullOrEmptyConverter"], Path = "Bezeichnung4" });

                // The last three description lines use font size 12 instead of 16, so they read as
                // secondary detail.
                Label labelValue5 = new Label { FontSize = 12, TextColor = (Color)App.Current.Resources["GrayDarker"], LineBreakMode = LineBreakMode.TailTruncation };
                labelValue5.SetBinding(Label.TextProperty, "Bezeichnung5");
                labelValue5.SetBinding(Label.IsVisibleProperty, new Binding { Converter = (IValueConverter)App.Current.Resources["IsNotNullOrEmptyConverter"], Path = "Bezeichnung5" });

                Label labelValue6 = new Label { FontSize = 12, TextColor = (Color)App.Current.Resources["GrayDarker"], LineBreakMode = LineBreakMode.TailTruncation };
                labelValue6.SetBinding(Label.TextProperty, "Bezeichnung6");
                labelValue6.SetBinding(Label.IsVisibleProperty, new Binding { Converter = (IValueConverter)App.Current.Resources["IsNotNullOrEmptyConverter"], Path = "Bezeichnung6" });

                Label labelValue7 = new Label { FontSize = 12, TextColor = (Color)App.Current.Resources["GrayDarker"], LineBreakMode = LineBreakMode.TailTruncation };
                labelValue7.SetBinding(Label.TextProperty, "Bezeichnung7");
                labelValue7.SetBinding(Label.IsVisibleProperty, new Binding { Converter = (IValueConverter)App.Current.Resources["IsNotNullOrEmptyConverter"], Path = "Bezeichnung7" });

                // A one-unit-high coloured box placed last in the column acts as the divider
                // between consecutive rows.
                BoxView boxViewSeparator1 = new BoxView { BackgroundColor = (Color)App.Current.Resources["BlueLight"], HeightRequest = 1 };

                // The outer horizontal stack has zero padding, margin and spacing, so only the
                // inner column's padding of 6 left, 4 top, 16 right and 4 bottom spaces the
                // content from the cell edges.
                StackLayout stackLayoutGrid = new StackLayout
                {
                    Orientation = StackOrientation.Horizontal,
                    Padding = new Thickness(0),
                    Margin = new Thickness(0),
                    Spacing = 0,
                    Children =
                    {
                        new StackLayout
                        {
                            // The children's order here is the top-to-bottom display order, with
                            // the separator last.
                            Orientation = StackOrientation.Vertical,
                            Padding = new Thickness(6, 4, 16, 4),
                            Spacing = 5,
                            HorizontalOptions = LayoutOptions.FillAndExpand,
                            Children =
                            {
                                stackLayoutLine1,
                                labelValue2,
                                labelValue2b,
                                labelValue3,
                                labelValue4,
                                labelValue5,
                                labelValue6,
                                labelValue7,
                                boxViewSeparator1
                            }
                        }
                    }
                };

                // The cell sets no binding context of its own; the list assigns each item as
                // context, and the path bindings above read their values from it.
                ViewCell viewCell = new ViewCell()
                {
                    View = stackLayoutGrid,
                };

                return viewCell;
            });
        }
    }
}
