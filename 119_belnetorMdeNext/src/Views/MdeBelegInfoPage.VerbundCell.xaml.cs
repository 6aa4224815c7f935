using belnetor.Mde.Next.ViewModels;
using Xamarin.CommunityToolkit.Extensions;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace belnetor.Mde.Next.Views
{
    public partial class MdeBelegInfoPage : ContentPage
    {
#if OTHER_VERSION // repeat of a member built in another piece of this class
        public MdeBelegInfoPage()
        {
            InitializeComponent();
        }
#endif

        /// <summary>
        /// Builds one list row in this order: the bold bundle heading, a two-by-two grid of
        /// captions over values, then a one-unit divider.
        /// </summary>
        private ViewCell CreateVerbundItemCell()
        {
            var cell = new ViewCell();

            var root = new StackLayout
            {
                Padding = new Thickness(16d, 4d),
                Spacing = 5d
            };

            var caption = new Label
            {
                FontSize = 18d,
                FontAttributes = FontAttributes.Bold,
                TextColor = GetColor("BlueDarkest"),
                LineBreakMode = LineBreakMode.TailTruncation,
                MinimumHeightRequest = 24d,
                HorizontalOptions = LayoutOptions.StartAndExpand
            };
            caption.SetBinding(Label.TextProperty, Translate("CaptionVerbund"));
            root.Children.Add(caption);

            var grid = new Grid
            {
                Margin = new Thickness(0d, 0d, 0d, 0d),
                RowSpacing = 0d,
                HorizontalOptions = LayoutOptions.Start
            };
            // The first column is sized by the packing-unit texts and the star column takes the
            // rest. EndAndExpand on the storage-location stacks pushes them to the right edge of
            // that column.
            grid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Auto });
            grid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Star });
            // The fixed row heights of 18 and 22 fit the caption and value font sizes of 12 and
            // 16. Raising those font sizes without raising these heights would clip the text.
            grid.RowDefinitions.Add(new RowDefinition { Height = new GridLength(18d) });
            grid.RowDefinitions.Add(new RowDefinition { Height = new GridLength(22d) });

            var veNummerCaption = new Label
            {
                FontSize = 12d,
                TextColor = GetColor("GrayDarker")
            };
            Grid.SetRow(veNummerCaption, 0);
            Grid.SetColumn(veNummerCaption, 0);
            veNummerCaption.SetBinding(Label.TextProperty, Translate("CaptionVENummer"));
            var veNummerCaptionStack = new StackLayout
            {
                Orientation = StackOrientation.Horizontal,
                HorizontalOptions = LayoutOptions.StartAndExpand
            };
            // The caption is placed inside a horizontal stack, and the stack is what goes into the
            // grid. The row and column set on the label itself are ignored, because only the stack
            // is a grid child.
            Grid.SetRow(veNummerCaptionStack, 0);
            Grid.SetColumn(veNummerCaptionStack, 0);
            veNummerCaptionStack.Children.Add(veNummerCaption);
            grid.Children.Add(veNummerCaptionStack);

            var lagerplatzCaption = new Label
            {
                FontSize = 12d,
                TextColor = GetColor("GrayDarker")
            };
            lagerplatzCaption.SetBinding(Label.TextProperty, Translate("CaptionLagerplatz"));
            var lagerplatzCaptionStack = new StackLayout
            {
                Orientation = StackOrientation.Horizontal,
                HorizontalOptions = LayoutOptions.EndAndExpand
            };
            Grid.SetRow(lagerplatzCaptionStack, 0);
            Grid.SetColumn(lagerplatzCaptionStack, 1);
            lagerplatzCaptionStack.Children.Add(lagerplatzCaption);
            grid.Children.Add(lagerplatzCaptionStack);

            var veNummerValue = new Label
            {
                FontSize = 16d,
                TextColor = GetColor("GrayDarker")
            };
            // These bind to the cell's BindingContext, so each list item must expose VENummer and
            // Lagerplatz properties. A missing property leaves the label empty.
            veNummerValue.SetBinding(Label.TextProperty, new Binding("VENummer"));
            var veNummerValueStack = new StackLayout
            {
                Orientation = StackOrientation.Horizontal,
                HorizontalOptions = LayoutOptions.StartAndExpand
            };
            Grid.SetRow(veNummerValueStack, 1);
            Grid.SetColumn(veNummerValueStack, 0);
            veNummerValueStack.Children.Add(veNummerValue);
            grid.Children.Add(veNummerValueStack);

            var lagerplatzValue = new Label
            {
                FontSize = 16d,
                TextColor = GetColor("GrayDarker")
            };
            lagerplatzValue.SetBinding(Label.TextProperty, new Binding("Lagerplatz"));
            var lagerplatzValueStack = new StackLayout
            {
                Orientation = StackOrientation.Horizontal,
                HorizontalOptions = LayoutOptions.EndAndExpand
            };
            Grid.SetRow(lagerplatzValueStack, 1);
            Grid.SetColumn(lagerplatzValueStack, 1);
            lagerplatzValueStack.Children.Add(lagerplatzValue);
            grid.Children.Add(lagerplatzValueStack);

            root.Children.Add(grid);

            var divider = new BoxView
            {
                BackgroundColor = GetColor("BlueLight"),
                HeightRequest = 1d
            };
            root.Children.Add(divider);

            cell.View = root;
            return cell;
        }

        private static BindingBase Translate(string key)
        {
            // ProvideValue is called with a null service provider, so this only works while
            // TranslateExtension does not need one. The returned binding is applied to a caption
            // below, so the text follows the extension's translation.
            return new TranslateExtension { Text = key }.ProvideValue(null);
        }

        private Color GetColor(string key)
        {
            // Page resources are checked before application resources, so a page-level color
            // overrides an app-wide one with the same key. A missing key, or a value that is not a
            // Color, falls back to Color.Default instead of throwing.
            if (Resources != null && Resources.TryGetValue(key, out var value) && value is Color color)
                return color;
            if (Application.Current?.Resources != null && Application.Current.Resources.TryGetValue(key, out var appValue) && appValue is Color appColor)
                return appColor;
            return Color.Default;
        }
    }
}
