#pragma warning disable 1591

using Xamarin.CommunityToolkit.Extensions;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace belnetor.Mde.Next.Views
{
    public partial class FaBelegZeitListPage : global::Xamarin.Forms.ContentPage
    {
        private sealed partial class ItemTemplateLoader
        {
            internal object LoadDataTemplate()
            {
                var cell = new ViewCell();

                var rootLayout = new StackLayout();
                rootLayout.Spacing = 4;
                rootLayout.Padding = new Thickness(16, 4);

                var belegIdLabel = new Label();
                belegIdLabel.SetBinding(Label.TextProperty, "BelId");
                belegIdLabel.FontSize = 18;
                belegIdLabel.HeightRequest = 24;
                belegIdLabel.FontAttributes = FontAttributes.Bold;
                belegIdLabel.SetDynamicResource(Label.TextColorProperty, "BlueDarkest");
                belegIdLabel.MinimumHeightRequest = 24;
                belegIdLabel.HorizontalOptions = LayoutOptions.StartAndExpand;
                rootLayout.Children.Add(belegIdLabel);

                var artikelnummerLabel = new Label();
                artikelnummerLabel.SetBinding(Label.TextProperty, "Artikelnummer");
                artikelnummerLabel.HeightRequest = 24;
                artikelnummerLabel.FontSize = 16;
                artikelnummerLabel.FontAttributes = FontAttributes.Bold;
                artikelnummerLabel.SetDynamicResource(Label.TextColorProperty, "GrayDarker");
                artikelnummerLabel.LineBreakMode = LineBreakMode.TailTruncation;
                rootLayout.Children.Add(artikelnummerLabel);

                var matchcodeLabel = new Label();
                matchcodeLabel.SetBinding(Label.TextProperty, "Matchcode");
                matchcodeLabel.HeightRequest = 24;
                matchcodeLabel.FontSize = 16;
                matchcodeLabel.FontAttributes = FontAttributes.Bold;
                matchcodeLabel.SetDynamicResource(Label.TextColorProperty, "GrayDarker");
                matchcodeLabel.LineBreakMode = LineBreakMode.TailTruncation;
                rootLayout.Children.Add(matchcodeLabel);

                var durationLayout = new StackLayout();
                durationLayout.Orientation = StackOrientation.Horizontal;

                var iconLabel = new Label();
                iconLabel.Text = "\uE425";
                iconLabel.FontFamily = "MaterialIcons";
                iconLabel.FontSize = 14;
                iconLabel.SetDynamicResource(Label.TextColorProperty, "GrayDarker");
                iconLabel.HeightRequest = 20;
                iconLabel.VerticalOptions = LayoutOptions.Center;
                durationLayout.Children.Add(iconLabel);

                var durationLabel = new Label();
                durationLabel.SetBinding(Label.TextProperty, "CurrentRunningDuration");
                durationLabel.FontSize = 14;
                durationLabel.SetDynamicResource(Label.TextColorProperty, "GrayDarker");
                durationLabel.HeightRequest = 20;
                durationLabel.VerticalOptions = LayoutOptions.Center;
                durationLayout.Children.Add(durationLabel);

                var ruestenLabel = new Label();
                ruestenLabel.SetBinding(VisualElement.IsVisibleProperty, "IsRuesten");
                var ruestenText = new TranslateExtension { Text = "CaptionRuesten" };
                ruestenLabel.SetBinding(Label.TextProperty, ((IMarkupExtension<BindingBase>)ruestenText).ProvideValue(null));
                ruestenLabel.FontSize = 14;
                ruestenLabel.SetDynamicResource(Label.TextColorProperty, "GrayDarker");
                ruestenLabel.HeightRequest = 20;
                ruestenLabel.VerticalOptions = LayoutOptions.Center;
                durationLayout.Children.Add(ruestenLabel);

                rootLayout.Children.Add(durationLayout);

                var separator = new BoxView();
                separator.SetDynamicResource(VisualElement.BackgroundColorProperty, "BlueLight");
                separator.HeightRequest = 1;
                rootLayout.Children.Add(separator);

                cell.View = rootLayout;
                return cell;
            }
        }
    }
}

#pragma warning restore 1591
