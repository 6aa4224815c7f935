/*
 * Application class for a Xamarin.Forms app: the constructor loads the paired XAML and shows a
 * Shell as the root page, and the lifecycle hooks are left empty. A nested class builds, in code,
 * a list cell that binds four text rows to an item's properties. Its colours are looked up by key
 * in the application resources, so the resources must be loaded before any cell is built.
 */
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace belnetor.Mde.Next {
    public partial class App : Application {
        public App() {
            // Must run before anything reads resources, because it loads the XAML, including any
            // resource dictionary declared there.
            InitializeComponent();

            MainPage = new Shell();
        }

        protected override void OnStart() {
            
        }

        protected override void OnSleep() {
            
        }

        protected override void OnResume() {
            
        }

        private static Color GetResourceColor(string key) {
            // The indexer throws if the key is missing, and the cast throws if the value is not a
            // Color.
            return (Color)Application.Current.Resources[key];
        }

        private sealed class IdentHeaderTemplate {
            /// <summary>
            /// Returns object to fit the DataTemplate factory shape, and each call builds a new
            /// cell. The bindings name properties on whatever item becomes the cell's
            /// BindingContext, and a missing property leaves its label empty.
            /// </summary>
            internal object LoadDataTemplate() {
                var cell = new ViewCell();

                // Thickness(16, 4) gives 16 units of padding left and right and 4 top and bottom,
                // so every child, the separator included, is inset 16 units from each side.
                var layout = new StackLayout {
                    Spacing = 0,
                    Padding = new Thickness(16, 4)
                };

                var artikelnummerLabel = new Label();
                artikelnummerLabel.SetBinding(Label.TextProperty, "Artikelnummer");
                artikelnummerLabel.FontSize = 18;
                artikelnummerLabel.FontAttributes = FontAttributes.Bold;
                artikelnummerLabel.TextColor = GetResourceColor("BlueDarkest");
                artikelnummerLabel.LineBreakMode = LineBreakMode.TailTruncation;
                // Lets the layout shrink this row, when space is short, to no less than 24 units.
                artikelnummerLabel.MinimumHeightRequest = 24;
                artikelnummerLabel.HorizontalOptions = LayoutOptions.StartAndExpand;
                layout.Children.Add(artikelnummerLabel);

                var matchcodeLabel = new Label();
                matchcodeLabel.SetBinding(Label.TextProperty, "Matchcode");
                matchcodeLabel.FontSize = 16;
                matchcodeLabel.FontAttributes = FontAttributes.Bold;
                matchcodeLabel.TextColor = GetResourceColor("GrayDarker");
                matchcodeLabel.LineBreakMode = LineBreakMode.TailTruncation;
                layout.Children.Add(matchcodeLabel);

                var auspraegungLabel = new Label();
                auspraegungLabel.SetBinding(Label.TextProperty, "AuspraegungText");
                auspraegungLabel.FontSize = 16;
                auspraegungLabel.FontAttributes = FontAttributes.Bold;
                auspraegungLabel.TextColor = GetResourceColor("GrayDarker");
                auspraegungLabel.LineBreakMode = LineBreakMode.TailTruncation;
                layout.Children.Add(auspraegungLabel);

                // A horizontal row so the stock value and its unit sit side by side.
                var bestandLayout = new StackLayout {
                    Orientation = StackOrientation.Horizontal
                };

                var bestandLabel = new Label();
                bestandLabel.SetBinding(Label.TextProperty, "BestandDisplay");
                bestandLabel.FontSize = 16;
                bestandLabel.TextColor = GetResourceColor("GrayDarker");
                bestandLayout.Children.Add(bestandLabel);

                var mengeneinheitLabel = new Label();
                mengeneinheitLabel.SetBinding(Label.TextProperty, "Mengeneinheit");
                mengeneinheitLabel.FontSize = 16;
                mengeneinheitLabel.TextColor = GetResourceColor("GrayDarker");
                bestandLayout.Children.Add(mengeneinheitLabel);

                layout.Children.Add(bestandLayout);

                // A 1-unit-high box acts as the rule under each item.
                var separator = new BoxView {
                    BackgroundColor = GetResourceColor("BlueLight"),
                    HeightRequest = 1
                };
                layout.Children.Add(separator);

                cell.View = layout;
                return cell;
            }
        }
    }
}
