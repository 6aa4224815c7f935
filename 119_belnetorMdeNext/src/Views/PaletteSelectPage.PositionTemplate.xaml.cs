/*
 * Builds, in code, the row template for a list of palette items. Each cell stacks a horizontal row
 * above a one-unit separator line. The row holds a 10-wide colour strip bound to FreigabeColor, a
 * transparent spacer whose width follows HierarchiePositionIndex, and a content column with a
 * caption-and-icon header and a number line. The item-level bindings resolve against each cell's
 * binding context.
 */
using Xamarin.CommunityToolkit.Extensions;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace belnetor.Mde.Next.Views
{
    public partial class PaletteSelectPage : ContentPage
    {
        /// <summary>
        /// The factory lambda runs each time the list creates a cell, so every cell gets its own
        /// fresh set of views.
        /// </summary>
        private static DataTemplate CreatePaletteItemTemplate()
        {
            return new DataTemplate(() =>
            {
                var releaseBox = new BoxView
                {
                    Margin = new Thickness(0),
                    WidthRequest = 10d,
                    VerticalOptions = LayoutOptions.Fill
                };
                releaseBox.SetBinding(VisualElement.BackgroundColorProperty, "FreigabeColor");

                var indentBox = new BoxView
                {
                    Margin = new Thickness(0),
                    BackgroundColor = Color.Transparent,
                    VerticalOptions = LayoutOptions.Fill
                };
                // The bound value becomes the spacer width, so a value of 20 pushes the content
                // column 20 units right of the strip.
                indentBox.SetBinding(VisualElement.WidthRequestProperty, "HierarchiePositionIndex");

                var captionLabel = new Label
                {
                    FontSize = 18d,
                    FontAttributes = FontAttributes.Bold,
                    TextColor = (Color)Application.Current.Resources["BlueDarkest"],
                    LineBreakMode = LineBreakMode.TailTruncation,
                    MinimumHeightRequest = 24d,
                    HorizontalOptions = LayoutOptions.StartAndExpand
                };
                // The markup extension is called directly with no service provider, and the
                // binding it returns for the key CaptionVerbund drives the caption text.
                captionLabel.SetBinding(Label.TextProperty,
                    ((IMarkupExtension<BindingBase>)new TranslateExtension { Text = "CaptionVerbund" }).ProvideValue(null));

                var icon = new Label
                {
                    StyleId = "icon",
                    FontSize = 24d,
                    FontFamily = "MaterialIcons",
                    VerticalOptions = LayoutOptions.Center,
                    HorizontalOptions = LayoutOptions.End
                };
                // With the MaterialIcons font, the bound code string is drawn as an icon glyph;
                // the next line binds its colour.
                icon.SetBinding(Label.TextProperty, "SelectionIconCode");
                icon.SetBinding(Label.TextColorProperty, "SelectionColor");

                var headerLayout = new StackLayout
                {
                    Orientation = StackOrientation.Horizontal
                };
                headerLayout.Children.Add(captionLabel);
                headerLayout.Children.Add(icon);

                var numberLabel = new Label
                {
                    FontSize = 16d,
                    FontAttributes = FontAttributes.Bold,
                    TextColor = (Color)Application.Current.Resources["GrayDarker"],
                    LineBreakMode = LineBreakMode.TailTruncation
                };
                numberLabel.SetBinding(Label.TextProperty, "VeNummer");

                var numberLayout = new StackLayout
                {
                    Orientation = StackOrientation.Horizontal,
                    VerticalOptions = LayoutOptions.StartAndExpand
                };
                numberLayout.Children.Add(numberLabel);

                var contentLayout = new StackLayout
                {
                    HorizontalOptions = LayoutOptions.FillAndExpand,
                    Padding = new Thickness(6d, 8d, 12d, 0d)
                };
                contentLayout.Children.Add(headerLayout);
                contentLayout.Children.Add(numberLayout);

                var rowLayout = new StackLayout
                {
                    Orientation = StackOrientation.Horizontal,
                    Padding = new Thickness(0),
                    Margin = new Thickness(0)
                };
                // Only the row is hidden; the separator below it stays in the cell.
                rowLayout.SetBinding(VisualElement.IsVisibleProperty, "ShowListItem");
                // Child order sets left-to-right placement: strip, then indent spacer, then
                // content.
                rowLayout.Children.Add(releaseBox);
                rowLayout.Children.Add(indentBox);
                rowLayout.Children.Add(contentLayout);

                var separator = new BoxView
                {
                    BackgroundColor = (Color)Application.Current.Resources["BlueLight"],
                    HeightRequest = 1d,
                    Margin = new Thickness(10d, 0d)
                };

                var cellLayout = new StackLayout();
                cellLayout.Children.Add(rowLayout);
                cellLayout.Children.Add(separator);

                return new ViewCell
                {
                    View = cellLayout
                };
            });
        }
    }
}
