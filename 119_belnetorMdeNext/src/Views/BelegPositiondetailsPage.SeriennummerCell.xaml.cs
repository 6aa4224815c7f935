/*
 * Builds, in code, the list cell that shows one item's short name (Kurzbezeichnung), a localized
 * caption next to its Seriennummer, an icon shown when IstSperrlager is set, and a colored status
 * bar on the left. Every binding resolves against the cell's BindingContext, and the colors are
 * read from Application.Current.Resources, so those keys must exist there as Color values before
 * this runs. The cell gets its own name scope so that the icon can later be found by name.
 */
using belnetor.Mde.Next.ViewModels;
using Xamarin.CommunityToolkit.Extensions;
using Xamarin.Forms;
using Xamarin.Forms.Internals;
using Xamarin.Forms.Xaml;

namespace belnetor.Mde.Next.Views
{
    public partial class BelegPositiondetailsPage : TabbedPage
    {
        /// <summary>
        /// Each call builds a new, independent cell tree; returning object fits the
        /// Func&lt;object&gt; shape of a DataTemplate factory.
        /// </summary>
        private object LoadDataTemplate()
        {
            // The title spans columns 0 and 1, which leaves column 2 for the icon.
            var titleLabel = new Label { FontSize = 18, FontAttributes = FontAttributes.Bold, TextColor = (Color)Application.Current.Resources["BlueDarkest"], LineBreakMode = LineBreakMode.TailTruncation, HorizontalOptions = LayoutOptions.FillAndExpand };
            titleLabel.SetBinding(Label.TextProperty, "Kurzbezeichnung");
            Grid.SetRow(titleLabel, 0);
            Grid.SetColumn(titleLabel, 0);
            Grid.SetColumnSpan(titleLabel, 2);

            // StyleId matches the name registered in the name scope below, so both identify the
            // same icon.
            var iconIstSperrlager = new Label { StyleId = "iconIstSperrlager", Text = "\uE897", FontSize = 24, TextColor = (Color)Application.Current.Resources["BlueDarkest"], FontFamily = "MaterialIcons", HorizontalOptions = LayoutOptions.FillAndExpand, HorizontalTextAlignment = TextAlignment.End };
            iconIstSperrlager.SetBinding(VisualElement.IsVisibleProperty, "IstSperrlager");
            Grid.SetRow(iconIstSperrlager, 0);
            Grid.SetColumn(iconIstSperrlager, 2);

            var captionLabel = new Label { FontSize = 16, TextColor = (Color)Application.Current.Resources["GrayDarker"] };
            // The text comes from the TranslateExtension binding for the "CaptionSerien" key, not
            // from the item.
            captionLabel.SetBinding(Label.TextProperty, ((IMarkupExtension<BindingBase>)new TranslateExtension { Text = "CaptionSerien" }).ProvideValue(null));
            Grid.SetRow(captionLabel, 1);
            Grid.SetColumn(captionLabel, 0);

            // TextTransform only changes how the serial is displayed; the bound value stays as it
            // is.
            var serialLabel = new Label { FontSize = 16, TextTransform = TextTransform.Uppercase, TextColor = (Color)Application.Current.Resources["BlueDarkest"], LineBreakMode = LineBreakMode.TailTruncation, HorizontalOptions = LayoutOptions.FillAndExpand, HorizontalTextAlignment = TextAlignment.End };
            serialLabel.SetBinding(Label.TextProperty, "Seriennummer");
            Grid.SetRow(serialLabel, 1);
            Grid.SetColumn(serialLabel, 1);
            Grid.SetColumnSpan(serialLabel, 2);

            // The third column is fixed at 25 units for the icon, and the two star columns split
            // the remaining width equally.
            var grid = new Grid
            {
                HorizontalOptions = LayoutOptions.CenterAndExpand,
                Padding = new Thickness(10, 8, 20, 12),
                Margin = 0,
                RowSpacing = 2,
                RowDefinitions =
                {
                    new RowDefinition { Height = new GridLength(22, GridUnitType.Absolute) },
                    new RowDefinition { Height = new GridLength(20, GridUnitType.Absolute) }
                },
                ColumnDefinitions =
                {
                    new ColumnDefinition { Width = new GridLength(1, GridUnitType.Star) },
                    new ColumnDefinition { Width = new GridLength(1, GridUnitType.Star) },
                    new ColumnDefinition { Width = new GridLength(25, GridUnitType.Absolute) }
                },
                Children =
                {
                    titleLabel,
                    iconIstSperrlager,
                    captionLabel,
                    serialLabel
                }
            };

            // The bar's color follows the item's FreigabeColor.
            var statusBar = new BoxView() { WidthRequest = 10, VerticalOptions = LayoutOptions.Fill, Margin = 0 };
            statusBar.SetBinding(VisualElement.BackgroundColorProperty, "FreigabeColor");

            var row = new StackLayout()
            {
                Orientation = StackOrientation.Horizontal,
                Padding = 0,
                Margin = 0,
                Children =
                {
                    statusBar,
                    new StackLayout() { HorizontalOptions = LayoutOptions.FillAndExpand, Children = { grid } }
                }
            };
            // Hiding the row leaves the separator line below it in place, because the line sits
            // outside the row.
            row.SetBinding(VisualElement.IsVisibleProperty, "ShowListItem");

            var cell = new ViewCell()
            {
                View = new StackLayout()
                {
                    Spacing = 0,
                    Children =
                    {
                        new StackLayout() { Spacing = 0, Children = { row } },
                        new BoxView() { HeightRequest = 1, BackgroundColor = (Color)Application.Current.Resources["BlueLight"], Margin = new Thickness(10, 0) }
                    }
                }
            };

            // Without this scope and registration, a FindByName lookup on the cell would not find
            // the icon.
            var nameScope = new NameScope();
            NameScope.SetNameScope(cell, nameScope);
            ((INameScope)nameScope).RegisterName("iconIstSperrlager", iconIstSperrlager);

            return cell;
        }
    }
}
