/*
 * Builds list cells in code for a palette selection page. Each cell is a horizontal row with a
 * colored bar, a transparent indent whose width comes from the item, and a content column. That
 * column holds a bold truncated text, an icon glyph and a thin separator line. All values are
 * bound by path against each cell's binding context. Fixed colors are looked up by resource key
 * through FindColor, page resources first, then application resources.
 */
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace belnetor.Mde.Next.Views
{
    public partial class PaletteSelectPage : ContentPage
    {
        public PaletteSelectPage()
        {
            InitializeComponent();
        }

        /// <summary>
        /// The factory lambda runs each time the list creates a cell, so FindColor reads the
        /// resources at that moment and not when the template object is built.
        /// </summary>
        private DataTemplate CreatePaletteItemTemplate()
        {
            return new DataTemplate(() =>
            {
                var itemLayout = new StackLayout
                {
                    Orientation = StackOrientation.Horizontal,
                    Padding = new Thickness(0),
                    Margin = new Thickness(0)
                };
                // Only the inner row is bound to ShowListItem; the outer wrapper and the ViewCell
                // itself stay in place when the row is hidden.
                itemLayout.SetBinding(VisualElement.IsVisibleProperty, "ShowListItem");

                var releaseBar = new BoxView
                {
                    Margin = new Thickness(0),
                    WidthRequest = 10,
                    VerticalOptions = LayoutOptions.Fill
                };
                releaseBar.SetBinding(VisualElement.BackgroundColorProperty, "FreigabeColor");
                itemLayout.Children.Add(releaseBar);

                var indent = new BoxView
                {
                    Margin = new Thickness(0),
                    BackgroundColor = Color.Transparent,
                    VerticalOptions = LayoutOptions.Fill
                };
                // The bound value is used directly as a width, so an item with 20 here gets a
                // 20-unit gap between the color bar and the content column.
                indent.SetBinding(VisualElement.WidthRequestProperty, "HierarchiePositionIndex");
                itemLayout.Children.Add(indent);

                var contentLayout = new StackLayout
                {
                    HorizontalOptions = LayoutOptions.FillAndExpand,
                    Padding = new Thickness(6, 8, 12, 0)
                };

                var rowLayout = new StackLayout
                {
                    Orientation = StackOrientation.Horizontal
                };

                var articleLabel = new Label
                {
                    FontSize = 18,
                    FontAttributes = FontAttributes.Bold,
                    TextColor = FindColor("BlueDarkest"),
                    LineBreakMode = LineBreakMode.TailTruncation,
                    MinimumHeightRequest = 24,
                    HorizontalOptions = LayoutOptions.StartAndExpand
                };
                articleLabel.SetBinding(Label.TextProperty, "Artikelnummer");
                rowLayout.Children.Add(articleLabel);

                // Both the glyph text and its color come from the item and are drawn in the
                // MaterialIcons family; the label beside it uses StartAndExpand, so this icon
                // stays at the row's right end.
                var icon = new Label
                {
                    StyleId = "icon",
                    FontSize = 24,
                    FontFamily = "MaterialIcons",
                    VerticalOptions = LayoutOptions.Center,
                    HorizontalOptions = LayoutOptions.End
                };
                icon.SetBinding(Label.TextProperty, "SelectionIconCode");
                icon.SetBinding(Label.TextColorProperty, "SelectionColor");
                rowLayout.Children.Add(icon);

                contentLayout.Children.Add(rowLayout);

                var separator = new BoxView
                {
                    BackgroundColor = FindColor("BlueLight"),
                    HeightRequest = 1,
                    Margin = new Thickness(10, 0)
                };
                contentLayout.Children.Add(separator);

                itemLayout.Children.Add(contentLayout);

                var outerLayout = new StackLayout();
                outerLayout.Children.Add(itemLayout);

                return new ViewCell { View = outerLayout };
            });
        }

        /// <summary>
        /// A key that is present but holds a non-Color value falls through to the next lookup. For
        /// example, a "BlueLight" key defined only at application level yields the application
        /// color. A key found nowhere yields Color.Default.
        /// </summary>
        private Color FindColor(string key)
        {
            if (Resources != null && Resources.TryGetValue(key, out var value) && value is Color pageColor)
            {
                return pageColor;
            }

            if (Application.Current?.Resources != null
                && Application.Current.Resources.TryGetValue(key, out var appValue)
                && appValue is Color appColor)
            {
                return appColor;
            }

            return Color.Default;
        }
    }
}
