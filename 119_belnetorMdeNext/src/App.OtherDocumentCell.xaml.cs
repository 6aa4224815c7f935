/*
 * Builds the app's list-row template for documents in code. The constructor loads the App.xaml
 * markup, and CreateDocumentCellTemplate returns a DataTemplate whose factory builds a fresh
 * ViewCell tree for each row. Each row shows a left accent strip beside a column. The column holds
 * a bold match code above a line with the start date, a translated separator and the id, and a
 * thin divider sits under it all. Colours are looked up by key in the application's Resources
 * dictionary, and text comes from bindings to the row item.
 */
using Xamarin.CommunityToolkit.Extensions;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace belnetor.Mde.Next
{
    /// <summary>
    /// Xamarin.Forms <see cref="Application"/> as main entry point for
    /// application lifecycle and cold starts.
    /// </summary>
    [XamlFilePath("App.xaml")]
    public partial class App : Application
    {
        public App()
        {
            // Loads the markup of App.xaml into this Application instance.
            InitializeComponent();
        }

        /// <summary>
        /// List cell showing a document's match code, planned start date and id.
        /// </summary>
        internal DataTemplate CreateDocumentCellTemplate()
        {
            // The factory lambda runs each time the list needs a new cell, so every row gets its
            // own views; the Resources lookups also happen then, and the indexer throws if a key
            // is absent.
            return new DataTemplate(() =>
            {
                // An 8-unit-wide strip that fills the row height; it stays transparent here, so it
                // only takes up space.
                var accent = new BoxView
                {
                    Margin = new Thickness(0),
                    BackgroundColor = Color.Transparent,
                    WidthRequest = 8,
                    VerticalOptions = LayoutOptions.Fill
                };

                var matchcode = new Label
                {
                    FontSize = 18,
                    FontAttributes = FontAttributes.Bold,
                    TextColor = (Color)Resources["BlueDarkest"],
                    LineBreakMode = LineBreakMode.TailTruncation
                };
                // The path is resolved against the cell's BindingContext, which is the list item.
                matchcode.SetBinding(Label.TextProperty, "Matchcode");

                var startDate = new Label
                {
                    FontSize = 16,
                    TextColor = (Color)Resources["GrayDarker"],
                    VerticalOptions = LayoutOptions.End
                };
                // The format string renders the date as two-digit day, two-digit month and
                // four-digit year joined by dots.
                startDate.SetBinding(Label.TextProperty, "Sollstarttermin", stringFormat: "{0:dd.MM.yyyy}");

                IMarkupExtension<BindingBase> separatorText = new TranslateExtension { Text = "TrennzeichenPunkt" };
                var separator = new Label
                {
                    FontSize = 16,
                    TextColor = (Color)Resources["GrayDarker"],
                    VerticalOptions = LayoutOptions.End
                };
                // The separator text comes from the binding the translate extension produces for
                // the key set above, not from a property of the row item.
                separator.SetBinding(Label.TextProperty, separatorText.ProvideValue(null));

                var documentId = new Label
                {
                    FontSize = 16,
                    TextColor = (Color)Resources["GrayDarker"],
                    VerticalOptions = LayoutOptions.End
                };
                documentId.SetBinding(Label.TextProperty, "BelId");

                var details = new StackLayout
                {
                    Orientation = StackOrientation.Horizontal
                };
                details.Children.Add(startDate);
                details.Children.Add(separator);
                details.Children.Add(documentId);

                var content = new StackLayout
                {
                    HorizontalOptions = LayoutOptions.FillAndExpand,
                    Padding = new Thickness(0, 10)
                };
                content.Children.Add(matchcode);
                content.Children.Add(details);

                // The accent strip sits left of the content column, and the column expands into
                // the remaining width.
                var row = new StackLayout
                {
                    Orientation = StackOrientation.Horizontal,
                    Padding = new Thickness(0),
                    Margin = new Thickness(0)
                };
                row.Children.Add(accent);
                row.Children.Add(content);

                var rowContainer = new StackLayout
                {
                    Spacing = 0
                };
                rowContainer.Children.Add(row);

                var divider = new BoxView
                {
                    BackgroundColor = (Color)Resources["BlueLight"],
                    HeightRequest = 1,
                    Margin = new Thickness(10, 0)
                };

                // Zero spacing keeps the 1-unit divider flush under the row, inset 10 units at
                // each side.
                var root = new StackLayout
                {
                    Spacing = 0
                };
                root.Children.Add(rowContainer);
                root.Children.Add(divider);

                return new ViewCell { View = root };
            });
        }
    }
}
