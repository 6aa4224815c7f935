/*
 * Builds a list row cell in code and returns it as a plain object. The cell holds a vertical stack
 * of three bold labels bound to BelId, Artikelnummer and Matchcode, then a horizontal strip, then
 * a separator line. The strip has a fixed icon glyph, a label bound to CurrentRunningDuration and
 * a translated caption that shows only while IsRuesten is true. Every binding resolves against the
 * row's BindingContext, and each color comes from GetStaticResource.
 */
using belnetor.Mde.Next.ViewModels;

using Xamarin.CommunityToolkit.Extensions;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace belnetor.Mde.Next.Views
{
    public partial class FaBelegZeitListPage : ContentPage
    {
        private object LoadDataTemplate()
        {
            ViewCell viewCell = new ViewCell();
            // Thickness(16, 4) gives 16 units of padding left and right and 4 units top and
            // bottom; Spacing puts 4 units between the stacked children.
            StackLayout stackLayout0 = new StackLayout() { Spacing = 4, Padding = new Thickness(16, 4) };
            Label idLabel = new Label()
            {
                FontSize = 18,
                HeightRequest = 24,
                FontAttributes = FontAttributes.Bold,
                TextColor = (Color)GetStaticResource("BlueDarkest"),
                MinimumHeightRequest = 24,
                HorizontalOptions = LayoutOptions.StartAndExpand
            };
            idLabel.SetBinding(Label.TextProperty, "BelId");
            stackLayout0.Children.Add(idLabel);
            // TailTruncation cuts long values with an ellipsis, so the text stays within the
            // 24-unit HeightRequest instead of wrapping.
            Label artikelnummerLabel = new Label()
            {
                HeightRequest = 24,
                FontSize = 16,
                FontAttributes = FontAttributes.Bold,
                TextColor = (Color)GetStaticResource("GrayDarker"),
                LineBreakMode = LineBreakMode.TailTruncation
            };
            artikelnummerLabel.SetBinding(Label.TextProperty, "Artikelnummer");
            stackLayout0.Children.Add(artikelnummerLabel);
            Label matchcodeLabel = new Label()
            {
                HeightRequest = 24,
                FontSize = 16,
                FontAttributes = FontAttributes.Bold,
                TextColor = (Color)GetStaticResource("GrayDarker"),
                LineBreakMode = LineBreakMode.TailTruncation
            };
            matchcodeLabel.SetBinding(Label.TextProperty, "Matchcode");
            stackLayout0.Children.Add(matchcodeLabel);

            StackLayout stackLayout1 = new StackLayout() { Orientation = StackOrientation.Horizontal };
            Label iconLabel = new Label()
            {
                Text = "\uE1A2",
                FontFamily = "MaterialIcons",
                FontSize = 14,
                TextColor = (Color)GetStaticResource("GrayDarker"),
                HeightRequest = 20,
                VerticalOptions = LayoutOptions.Center
            };
            stackLayout1.Children.Add(iconLabel);
            Label durationLabel = new Label()
            {
                FontSize = 14,
                TextColor = (Color)GetStaticResource("GrayDarker"),
                HeightRequest = 20,
                VerticalOptions = LayoutOptions.Center
            };
            durationLabel.SetBinding(Label.TextProperty, "CurrentRunningDuration");
            stackLayout1.Children.Add(durationLabel);
            Label ruestenLabel = new Label()
            {
                FontSize = 14,
                TextColor = (Color)GetStaticResource("GrayDarker"),
                HeightRequest = 20,
                VerticalOptions = LayoutOptions.Center
            };
            // Binding IsVisible to IsRuesten hides this caption for rows where that value is
            // false, while the icon and duration stay visible.
            ruestenLabel.SetBinding(VisualElement.IsVisibleProperty, "IsRuesten");
            TranslateExtension ruestenCaption = new TranslateExtension() { Text = "CaptionRuesten" };
            // With no XAML parser here, the extension is asked directly for its binding, and null
            // is passed because there is no service provider. The text then follows the
            // BindingBase the extension returns for the key CaptionRuesten.
            ruestenLabel.SetBinding(Label.TextProperty, ((IMarkupExtension<BindingBase>)ruestenCaption).ProvideValue(null));
            stackLayout1.Children.Add(ruestenLabel);

            stackLayout0.Children.Add(stackLayout1);

            // Added last with a height of 1, this box draws a thin line under the row.
            BoxView boxView = new BoxView() { BackgroundColor = (Color)GetStaticResource("BlueLight"), HeightRequest = 1 };

            stackLayout0.Children.Add(boxView);

            viewCell.View = stackLayout0;

            return viewCell;
        }

        /// <summary>
        /// Looks in the page's own resources first, so a page entry overrides an application entry
        /// with the same key. A key that is in neither dictionary is not handled here, and each
        /// caller's cast to Color fails if the entry is of another type.
        /// </summary>
        private object GetStaticResource(string key)
        {
            if (Resources != null && Resources.TryGetValue(key, out object value))
                return value;
            return Application.Current.Resources[key];
        }
    }
}
