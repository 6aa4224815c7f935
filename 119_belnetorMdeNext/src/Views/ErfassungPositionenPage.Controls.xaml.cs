/*
 * Builds the page's labels, buttons and entry bindings in code and places them into containers
 * declared in the XAML. The constructor first loads the XAML, then calls InitializeControls, which
 * binds every control by string path to the page's BindingContext and sets none of the data
 * itself. Each control's text, visibility, enabled state, colour and command come from those bound
 * properties. The controls are then grouped into four vertical stacks, one per named container.
 */
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

using belnetor.Mde.Next.Controls;

namespace belnetor.Mde.Next.Views
{
    public partial class ErfassungPositionenPage : AndroidBackButtonContentPage
    {
        public ErfassungPositionenPage()
        {
            // This must run first because it creates the XAML-named elements (LagerPlatzEntry,
            // VENummerEntry and the four containers), which InitializeControls uses directly;
            // before it those fields are null.
            InitializeComponent();
            InitializeControls();
        }

        private void InitializeControls()
        {
            var title1Label = new Label();
            title1Label.SetBinding(Label.TextProperty, "TitleCaption1");

            var title2Label = new Label();
            title2Label.SetBinding(Label.TextProperty, "TitleCaption2");
            // IsVisibleProperty here is the inherited VisualElement bindable property, the same
            // one every view has, so it applies to the label even though it is reached through the
            // page.
            title2Label.SetBinding(IsVisibleProperty, "TitleCaption2Visible");

            var skipPositionButton = new Button { Text = "Überspringen" };
            skipPositionButton.SetBinding(IsVisibleProperty, "SkipPositionVisible");
            skipPositionButton.SetBinding(Button.CommandProperty, "SkipPositionCommand");

            var leerInventurLagerplatzButton = new Button { Text = "Lagerplatz leer" };
            leerInventurLagerplatzButton.SetBinding(IsVisibleProperty, "LeerInventurLagerplatzVisible");
            leerInventurLagerplatzButton.SetBinding(Button.CommandProperty, "LeerInventurLagerplatzCommand");

            // Title and Text are bound to different paths, so the entry's caption and its scanned
            // or typed value come from separate properties, and pressing submit and tapping the
            // right icon go to two separate commands.
            LagerPlatzEntry.SetBinding(IconedEntry.TitleProperty, "Kurzbezeichnung");
            LagerPlatzEntry.SetBinding(IconedEntry.RightIconTappedCommandProperty, "SelectLagerPlatzCommand");
            LagerPlatzEntry.SetBinding(IconedEntry.SubmitCommandProperty, "SubmitLagerPlatzCommand");
            LagerPlatzEntry.SetBinding(IconedEntry.IsReadonlyProperty, "LagerkennungReadonly");
            LagerPlatzEntry.SetBinding(IconedEntry.TextProperty, "KurzbezeichnungScanned");

            // Mirrors the storage-location entry with article commands instead, so both entries
            // share the same pattern of title, value, submit, icon tap and read-only flag.
            VENummerEntry.SetBinding(IconedEntry.TitleProperty, "VENummer");
            VENummerEntry.SetBinding(IconedEntry.SubmitCommandProperty, "SubmitArtikelCommand");
            VENummerEntry.SetBinding(IconedEntry.RightIconTappedCommandProperty, "SelectArtikelCommand");
            VENummerEntry.SetBinding(IconedEntry.IsReadonlyProperty, "VeNummerReadonly");
            VENummerEntry.SetBinding(IconedEntry.TextProperty, "VENummerScanned");

            var artikelnummerLabel = new Label();
            // A dotted path reads Artikelnummer from the nested MdeBelegPosition object; while
            // that object is null the label shows no text.
            artikelnummerLabel.SetBinding(Label.TextProperty, "MdeBelegPosition.Artikelnummer");

            var submitButton = new Button { Text = "Erfassen", BackgroundColor = Color.Green };
            submitButton.SetBinding(Button.CommandProperty, "SubmitAutoArtikelCommand");

            var deleteButton = new Button { Text = "Entfernen", BackgroundColor = Color.Red };
            deleteButton.SetBinding(Button.CommandProperty, "DeletePositionCommand");

            var bilderIcon = new Button { Text = "Bilder" };
            bilderIcon.SetBinding(IsEnabledProperty, "BilderIconEnabled");
            bilderIcon.SetBinding(Button.CommandProperty, "ShowPhotoCommand");
            bilderIcon.SetBinding(Button.TextColorProperty, "BilderIconColor");

            var bilderIconCounter = new Label();
            // The counter's visibility is bound separately from the photo button's enabled state,
            // so the button can be shown disabled with or without a count.
            bilderIconCounter.SetBinding(IsVisibleProperty, "BilderVisible");
            bilderIconCounter.SetBinding(Label.TextProperty, "BilderCount");

            var infoIcon = new Button { Text = "Info" };
            infoIcon.SetBinding(IsEnabledProperty, "InfoIconEnabled");
            infoIcon.SetBinding(Button.TextColorProperty, "InfoIconColor");
            infoIcon.SetBinding(Button.CommandProperty, "ShowPositionInfoCommand");

            var belegpositionBezeichnung1Label = new Label();
            belegpositionBezeichnung1Label.SetBinding(Label.TextProperty, "MdeBelegPosition.Bezeichnung1");
            var bezeichnung1Tapped = new TapGestureRecognizer();
            // Tapping the first description label runs the same command as the "Erfassen" button,
            // giving two ways to trigger one action.
            bezeichnung1Tapped.SetBinding(TapGestureRecognizer.CommandProperty, "SubmitAutoArtikelCommand");
            belegpositionBezeichnung1Label.GestureRecognizers.Add(bezeichnung1Tapped);

            var belegpositionBezeichnung2Label = new Label();
            belegpositionBezeichnung2Label.SetBinding(Label.TextProperty, "Bezeichnung2");

            // StackLayout stacks vertically by default, so each Children list order is the
            // top-to-bottom order on screen.
            BelegInfoLeftHandGrid.Children.Add(new StackLayout
            {
                Children = { title1Label, title2Label, artikelnummerLabel, belegpositionBezeichnung1Label, belegpositionBezeichnung2Label }
            });
            BelegInfoRightHandGrid.Children.Add(new StackLayout
            {
                Children = { infoIcon, bilderIcon, bilderIconCounter }
            });
            shoppingCartLeftHandGrid.Children.Add(new StackLayout
            {
                Children = { skipPositionButton, leerInventurLagerplatzButton }
            });
            shoppingCartRightHandGrid.Children.Add(new StackLayout
            {
                Children = { submitButton, deleteButton }
            });
        }
    }
}
