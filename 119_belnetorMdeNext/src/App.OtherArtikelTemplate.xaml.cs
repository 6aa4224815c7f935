/*
 * Registers an application-wide data template under the key "DataTemplateArtikel" that builds one
 * list cell per bound item. The constructor first loads the XAML resources, then stores a factory
 * lambda. Each time the template is instantiated, the lambda builds fresh views, reads colors by
 * key from the application's resources and binds labels by property name to the item. The cell
 * stacks two bold lines, a gray bold line, a row with two values side by side, and a one-unit
 * separator line.
 */
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace belnetor.Mde.Next
{
    [XamlFilePath("App.xaml")]
    public partial class App : Application
    {
        public App()
        {
            // Must run before any cell is built so the color keys read inside the template are
            // already loaded from App.xaml.
            InitializeComponent();

            // Assigning by key replaces any template already stored under this name.
            Current.Resources["DataTemplateArtikel"] = new DataTemplate(() =>
            {
                // Thickness(16, 4) gives 16 units left and right and 4 top and bottom, and zero
                // spacing keeps the lines tight.
                var stack = new StackLayout
                {
                    Spacing = 0,
                    Padding = new Thickness(16, 4)
                };

                var lblVersandeinheitDisplay = new Label
                {
                    FontSize = 18,
                    FontAttributes = FontAttributes.Bold,
                    TextColor = (Color)Resources["BlueDarkest"],
                    LineBreakMode = LineBreakMode.TailTruncation,
                    MinimumHeightRequest = 24,
                    HorizontalOptions = LayoutOptions.StartAndExpand,
                };
                // The binding path is the item's property name and is not checked at compile time.
                lblVersandeinheitDisplay.SetBinding(Label.TextProperty, "VersandeinheitDisplay");
                stack.Children.Add(lblVersandeinheitDisplay);

                var lblArtikelnummer = new Label
                {
                    FontSize = 18,
                    FontAttributes = FontAttributes.Bold,
                    TextColor = (Color)Resources["BlueDarkest"],
                    LineBreakMode = LineBreakMode.TailTruncation,
                    MinimumHeightRequest = 24,
                    HorizontalOptions = LayoutOptions.StartAndExpand,
                };
                lblArtikelnummer.SetBinding(Label.TextProperty, "Artikelnummer");
                stack.Children.Add(lblArtikelnummer);

                var lblMatchcode = new Label
                {
                    FontSize = 16,
                    FontAttributes = FontAttributes.Bold,
                    TextColor = (Color)Resources["GrayDarker"],
                    LineBreakMode = LineBreakMode.TailTruncation
                };
                lblMatchcode.SetBinding(Label.TextProperty, "Matchcode");
                stack.Children.Add(lblMatchcode);

                // A horizontal row puts the two values next to each other on one line.
                var stack2 = new StackLayout
                {
                    Orientation = StackOrientation.Horizontal
                };

                var lblBestandDisplay = new Label
                {
                    FontSize = 16,
                    TextColor = (Color)Resources["GrayDarker"],
                };
                lblBestandDisplay.SetBinding(Label.TextProperty, "BestandDisplay");
                stack2.Children.Add(lblBestandDisplay);

                var lblMengeneinheit = new Label
                {
                    FontSize = 16,
                    TextColor = (Color)Resources["GrayDarker"],
                };
                lblMengeneinheit.SetBinding(Label.TextProperty, "Mengeneinheit");
                stack2.Children.Add(lblMengeneinheit);
                stack.Children.Add(stack2);

                // HeightRequest 1 turns the BoxView into a thin divider under each cell.
                var boxview = new BoxView
                {
                    BackgroundColor = (Color)Resources["BlueLight"],
                    HeightRequest = 1
                };
                stack.Children.Add(boxview);

                // A ViewCell is returned so the template can serve as a list cell.
                return new ViewCell { View = stack };
            });
        }
    }
}
