/*
 * Builds a page in code with a two-line title view, the production article's number and up to five
 * description lines, and a framed input area below them. The input area holds entries for article,
 * quantity, batch, serial number and expiry date, plus a submit button. The batch, serial and
 * expiry inputs appear only when their bound visibility flags are true. Every binding path
 * resolves against the page's BindingContext. The back button override is switched on at the
 * start.
 */
using belnetor.Mde.Next.Controls;
using System.Windows.Input;
using Xamarin.CommunityToolkit.Extensions;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace belnetor.Mde.Next.Views
{
    public partial class ErfassungStuecklistenHeadPage : AndroidBackButtonContentPage
    {
        /// <summary>
        /// These inputs are kept as fields so they stay reachable after InitializeComponent assigns
        /// them. Before it runs, they are null.
        /// </summary>
        private IconedEntry ArtikelnummerEntry;
        private IconedEntry MengeEntry;
        private IconedEntry ChargeEntry;
        private IconedEntry SerienNrEntry;
        private IconedEntryDatePicker MHD;

        public ErfassungStuecklistenHeadPage()
        {
            InitializeComponent();
        }

        private static Color ResourceColor(string key)
        {
            // The resource must exist and hold a Color, otherwise the lookup or the cast throws.
            return (Color)Application.Current.Resources[key];
        }

        private static BindingBase Translate(string key)
        {
            // Calls the XAML markup extension directly from code with no service provider, so
            // callers get a binding rather than a fixed string.
            return ((IMarkupExtension<BindingBase>)new TranslateExtension { Text = key }).ProvideValue(null);
        }

        private static Label CreateDescriptionLabel(string textPath, string visiblePath)
        {
            var label = new Label
            {
                FontSize = 18,
                TextColor = ResourceColor("BlueDarkest")
            };
            label.SetBinding(Label.TextProperty, textPath);
            // Only optional description lines pass a visibility path; those are truncated to one
            // line, while the always-shown first description wraps.
            if (visiblePath != null)
            {
                label.SetBinding(VisualElement.IsVisibleProperty, visiblePath);
                label.LineBreakMode = LineBreakMode.TailTruncation;
            }
            return label;
        }

        /// <summary>
        /// The expiry date picker is not an IconedEntry, so it sets the same three colors itself,
        /// using FrameBGColor.
        /// </summary>
        private static void ApplyEntryColors(IconedEntry entry)
        {
            entry.MainFrameBorderColor = ResourceColor("Blue");
            entry.FrameBackgroundColor = ResourceColor("White");
            entry.ActiveBorderColor = ResourceColor("BlueDarkest");
        }

        /// <summary>
        /// Builds the whole page in code; every binding path resolves against the page's
        /// BindingContext.
        /// </summary>
        private void InitializeComponent()
        {
            SetValue(EnableBackButtonOverrideProperty, true);

            // Title view
            var titleGrid = new Grid { RowSpacing = 0 };
            titleGrid.RowDefinitions.Add(new RowDefinition { Height = new GridLength(25) });
            titleGrid.RowDefinitions.Add(new RowDefinition { Height = new GridLength(18) });
            titleGrid.ColumnDefinitions.Add(new ColumnDefinition());
            titleGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(50) });

            var titleLabel1 = new Label
            {
                TextColor = Color.White,
                FontSize = 18,
                Padding = new Thickness(0),
                Margin = new Thickness(0),
                LineBreakMode = LineBreakMode.TailTruncation
            };
            Grid.SetRow(titleLabel1, 0);
            Grid.SetColumn(titleLabel1, 0);
            titleLabel1.SetBinding(Label.TextProperty, "TitleCaption1");
            titleGrid.Children.Add(titleLabel1);

            var titleLabel2 = new Label
            {
                TextColor = Color.White,
                FontSize = 14,
                Padding = new Thickness(0),
                Margin = new Thickness(0),
                LineBreakMode = LineBreakMode.TailTruncation
            };
            Grid.SetRow(titleLabel2, 1);
            Grid.SetColumn(titleLabel2, 0);
            titleLabel2.SetBinding(Label.TextProperty, "TitleCaption2");
            titleLabel2.SetBinding(VisualElement.IsVisibleProperty, "TitleCaption2Visible");
            titleGrid.Children.Add(titleLabel2);

            var titleStack = new StackLayout { Padding = new Thickness(0, 5) };
            titleStack.Children.Add(titleGrid);
            NavigationPage.SetTitleView(this, titleStack);

            // Content
            var rootStack = new StackLayout
            {
                VerticalOptions = LayoutOptions.EndAndExpand,
                Spacing = 0
            };

            var articleStack = new StackLayout
            {
                Spacing = 0,
                Padding = new Thickness(16)
            };

            var articleCaption = new Label
            {
                FontSize = 12,
                TextColor = ResourceColor("GrayDarker")
            };
            articleCaption.SetBinding(Label.TextProperty, Translate("CaptionFertigungsartikel"));
            articleStack.Children.Add(articleCaption);

            var articleNumberStack = new StackLayout
            {
                Margin = new Thickness(0),
                Padding = new Thickness(0),
                Orientation = StackOrientation.Horizontal
            };
            var articleNumberLabel = new Label
            {
                FontAttributes = FontAttributes.Bold,
                FontSize = 26,
                TextColor = ResourceColor("BlueDarkest"),
                HorizontalOptions = LayoutOptions.FillAndExpand
            };
            articleNumberLabel.SetBinding(Label.TextProperty, "MdeBelegPosition.Artikelnummer");
            articleNumberStack.Children.Add(articleNumberLabel);
            articleStack.Children.Add(articleNumberStack);

            var descriptionCaption = new Label
            {
                Margin = new Thickness(0, 16, 0, 0),
                FontSize = 12,
                TextColor = ResourceColor("GrayDarker")
            };
            descriptionCaption.SetBinding(Label.TextProperty, Translate("CaptionBezeichnung"));
            articleStack.Children.Add(descriptionCaption);

            articleStack.Children.Add(CreateDescriptionLabel("MdeBelegPosition.Bezeichnung1", null));
            articleStack.Children.Add(CreateDescriptionLabel("MdeBelegPosition.Bezeichnung2", "Bezeichnung2Visible"));
            articleStack.Children.Add(CreateDescriptionLabel("AuspraegungTextShown", "AuspraegungTextShownVisible"));
            articleStack.Children.Add(CreateDescriptionLabel("MdeBelegPosition.Bezeichnung3", "Bezeichnung3Visible"));
            articleStack.Children.Add(CreateDescriptionLabel("MdeBelegPosition.Bezeichnung4", "Bezeichnung4Visible"));

            rootStack.Children.Add(articleStack);

            var inputOuterStack = new StackLayout
            {
                VerticalOptions = LayoutOptions.EndAndExpand,
                Spacing = 0
            };

            var inputFrame = new Frame
            {
                BackgroundColor = ResourceColor("BlueLight"),
                VerticalOptions = LayoutOptions.EndAndExpand
            };

            var inputStack = new StackLayout
            {
                Padding = new Thickness(-5),
                Spacing = 10
            };

            // Article number
            ArtikelnummerEntry = new IconedEntry();
            ArtikelnummerEntry.SetBinding(IconedEntry.TitleProperty, Translate("Artikel_NVE"));
            ArtikelnummerEntry.SetBinding(IconedEntry.TextProperty, "Artikelnummer");
            ArtikelnummerEntry.SetValue(IconedEntry.LeftIconCodeProperty, "\uF206");
            ArtikelnummerEntry.SetValue(IconedEntry.HasFrameProperty, true);
            ApplyEntryColors(ArtikelnummerEntry);
            ArtikelnummerEntry.SetBinding(IconedEntry.SubmitCommandProperty, "SubmitArtikelCommand");
            ArtikelnummerEntry.SetValue(IconedEntry.RightIconCodeProperty, "\uE8B6");
            ArtikelnummerEntry.SetValue(IconedEntry.RightIconVisibleProperty, true);
            ArtikelnummerEntry.SetBinding(IconedEntry.RightIconTappedCommandProperty, "SelectArtikelCommand");
            ArtikelnummerEntry.SetBinding(IconedEntry.IsReadonlyProperty, "ArtikelnummerReadonly");
            ArtikelnummerEntry.SetBinding(IconedEntry.TextChangedNewValueProperty, new Binding("ArtikelnummerScanned", BindingMode.TwoWay));
            inputStack.Children.Add(ArtikelnummerEntry);

            // Quantity
            MengeEntry = new IconedEntry();
            MengeEntry.SetBinding(IconedEntry.TitleProperty, "MengeBezeichnung");
            MengeEntry.SetBinding(IconedEntry.TextProperty, "Menge");
            ApplyEntryColors(MengeEntry);
            MengeEntry.SetValue(IconedEntry.LeftIconCodeProperty, "\uF206");
            MengeEntry.SetBinding(IconedEntry.SubmitCommandProperty, "HandleMengeInputCommand");
            MengeEntry.SetValue(IconedEntry.HasFrameProperty, true);
            MengeEntry.SetValue(IconedEntry.KeyboardProperty, Keyboard.Numeric);
            MengeEntry.SetValue(IconedEntry.IsNummericProperty, true);
            MengeEntry.SetBinding(IconedEntry.TextChangedNewValueProperty, new Binding("MengeScanned", BindingMode.TwoWay));
            inputStack.Children.Add(MengeEntry);

            // Batch
            ChargeEntry = new IconedEntry();
            ChargeEntry.SetBinding(IconedEntry.TitleProperty, Translate("CaptionCharge"));
            ChargeEntry.SetValue(IconedEntry.LeftIconCodeProperty, "\uF206");
            ChargeEntry.SetBinding(IconedEntry.TextProperty, "Chargenummer");
            ChargeEntry.SetValue(IconedEntry.HasFrameProperty, true);
            ApplyEntryColors(ChargeEntry);
            ChargeEntry.SetBinding(VisualElement.IsVisibleProperty, "ChargenummerVisible");
            inputStack.Children.Add(ChargeEntry);

            // Serial number
            SerienNrEntry = new IconedEntry();
            SerienNrEntry.SetBinding(IconedEntry.TitleProperty, Translate("CaptionSerien"));
            SerienNrEntry.SetValue(IconedEntry.LeftIconCodeProperty, "\uF206");
            SerienNrEntry.SetBinding(IconedEntry.TextProperty, "Seriennummer");
            SerienNrEntry.SetValue(IconedEntry.HasFrameProperty, true);
            ApplyEntryColors(SerienNrEntry);
            SerienNrEntry.SetBinding(VisualElement.IsVisibleProperty, "SeriennummerVisible");
            inputStack.Children.Add(SerienNrEntry);

            // Expiry date
            MHD = new IconedEntryDatePicker();
            MHD.SetBinding(IconedEntryDatePicker.TitleProperty, Translate("CaptionVerfallsdatum"));
            MHD.SetValue(IconedEntryDatePicker.LeftIconCodeProperty, "\uF206");
            MHD.SetBinding(IconedEntryDatePicker.DateProperty, "Verfallsdatum");
            MHD.SetValue(IconedEntryDatePicker.HasFrameProperty, true);
            MHD.MainFrameBorderColor = ResourceColor("Blue");
            MHD.ActiveBorderColor = ResourceColor("BlueDarkest");
            MHD.FrameBGColor = ResourceColor("White");
            MHD.SetBinding(VisualElement.IsVisibleProperty, "VerfallsdatumVisible");
            inputStack.Children.Add(MHD);

            // Submit button
            var submitButton = new Button
            {
                BackgroundColor = ResourceColor("Interactive"),
                TextTransform = TextTransform.Uppercase,
                TextColor = ResourceColor("White"),
                FontSize = 16,
                CornerRadius = 4,
                HeightRequest = 48,
                MinimumHeightRequest = 48
            };
            submitButton.SetBinding(Button.TextProperty, "ButtonCaption");
            submitButton.SetBinding(Button.CommandProperty, "SubmitCommand");
            inputStack.Children.Add(submitButton);

            inputFrame.Content = inputStack;
            inputOuterStack.Children.Add(inputFrame);
            rootStack.Children.Add(inputOuterStack);

            Content = rootStack;
        }
    }
}
