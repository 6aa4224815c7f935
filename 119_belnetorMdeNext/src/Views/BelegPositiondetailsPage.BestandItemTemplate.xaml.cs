/*
 * Builds a list cell layout in code and resolves its colours from resource dictionaries.
 * CreateBestandItemTemplate returns a DataTemplate whose factory builds a fresh ViewCell each time
 * content is created from it, with every view bound to properties of the item in its binding
 * context. GetResourceColor runs inside that factory, so colours are looked up again for each new
 * cell: the page's resources first, then the application's.
 */
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace belnetor.Mde.Next.Views
{
    public partial class BelegPositiondetailsPage : TabbedPage
    {
        public BelegPositiondetailsPage()
        {
            InitializeComponent();
        }

        /// <summary>
        /// Cell tree: outerStack holds innerStack and the separator; innerStack holds itemStack,
        /// which places the colour bar to the left of contentStack, which holds the grid. The
        /// item's properties FreigabeColor, IconCode, IstSperrlager, Kurzbezeichnung,
        /// BestandDisplay, VersandeinheitDisplay and ShowListItem must exist for these bindings to
        /// show anything.
        /// </summary>
        private DataTemplate CreateBestandItemTemplate()
        {
            return new DataTemplate(() =>
            {
                var colorBar = new BoxView
                {
                    Margin = new Thickness(0),
                    WidthRequest = 10,
                    VerticalOptions = LayoutOptions.Fill
                };
                // The 10-unit bar has no text; its colour comes only from the bound FreigabeColor,
                // and it fills the cell height.
                colorBar.SetBinding(VisualElement.BackgroundColorProperty, "FreigabeColor");

                var grid = new Grid
                {
                    HorizontalOptions = LayoutOptions.CenterAndExpand,
                    Padding = new Thickness(10, 8, 20, 6),
                    Margin = new Thickness(0)
                };
                // Grid of two fixed rows (22 and 20 units) and three columns: a 25-unit icon
                // column, a star column that takes the remaining width, and an auto column sized
                // to the stock text.
                grid.RowDefinitions.Add(new RowDefinition { Height = new GridLength(22) });
                grid.RowDefinitions.Add(new RowDefinition { Height = new GridLength(20) });
                grid.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(25) });
                grid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Star });
                grid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Auto });

                var iconPalettenBestand = new Label
                {
                    StyleId = "iconPalettenBestand",
                    TextColor = GetResourceColor("BlueDarkest"),
                    FontSize = 24,
                    FontFamily = "MaterialIcons",
                    HorizontalOptions = LayoutOptions.FillAndExpand,
                    HorizontalTextAlignment = TextAlignment.End
                };
                iconPalettenBestand.SetBinding(Label.TextProperty, "IconCode");
                // The icon is shown only while IstSperrlager is true; otherwise column 0 stays
                // empty but keeps its 25-unit width.
                iconPalettenBestand.SetBinding(VisualElement.IsVisibleProperty, "IstSperrlager");
                Grid.SetColumn(iconPalettenBestand, 0);
                Grid.SetRow(iconPalettenBestand, 0);
                grid.Children.Add(iconPalettenBestand);

                var kurzbezeichnungLabel = new Label
                {
                    FontSize = 18,
                    TextColor = GetResourceColor("BlueDarkest"),
                    LineBreakMode = LineBreakMode.TailTruncation,
                    HorizontalOptions = LayoutOptions.FillAndExpand
                };
                // Tail truncation lets long text shorten in the star column, so the auto column's
                // stock text is not pushed out.
                kurzbezeichnungLabel.SetBinding(Label.TextProperty, "Kurzbezeichnung");
                Grid.SetColumn(kurzbezeichnungLabel, 1);
                Grid.SetRow(kurzbezeichnungLabel, 0);
                grid.Children.Add(kurzbezeichnungLabel);

                var bestandLabel = new Label
                {
                    FontSize = 16,
                    TextColor = GetResourceColor("BlueDarkest"),
                    LineBreakMode = LineBreakMode.NoWrap,
                    HorizontalOptions = LayoutOptions.FillAndExpand,
                    HorizontalTextAlignment = TextAlignment.End
                };
                // NoWrap keeps the stock value on one line, and End alignment right-aligns it in
                // the auto column.
                bestandLabel.SetBinding(Label.TextProperty, "BestandDisplay");
                Grid.SetColumn(bestandLabel, 2);
                Grid.SetRow(bestandLabel, 0);
                grid.Children.Add(bestandLabel);

                var versandeinheitLabel = new Label
                {
                    FontSize = 16,
                    TextColor = GetResourceColor("BlueDarkest"),
                    LineBreakMode = LineBreakMode.TailTruncation,
                    HorizontalOptions = LayoutOptions.FillAndExpand
                };
                versandeinheitLabel.SetBinding(Label.TextProperty, "VersandeinheitDisplay");
                Grid.SetColumn(versandeinheitLabel, 1);
                // Spans columns 1 and 2 of the second row, so this text lines up under the
                // Kurzbezeichnung and can use the stock column's width too; column 0 of that row
                // stays empty.
                Grid.SetColumnSpan(versandeinheitLabel, 2);
                Grid.SetRow(versandeinheitLabel, 1);
                grid.Children.Add(versandeinheitLabel);

                var contentStack = new StackLayout
                {
                    HorizontalOptions = LayoutOptions.FillAndExpand
                };
                contentStack.Children.Add(grid);

                var itemStack = new StackLayout
                {
                    Orientation = StackOrientation.Horizontal,
                    Padding = new Thickness(0),
                    Margin = new Thickness(0)
                };
                // Hiding itemStack through ShowListItem removes the bar and the text, but the
                // separator is a sibling of innerStack and stays visible.
                itemStack.SetBinding(VisualElement.IsVisibleProperty, "ShowListItem");
                itemStack.Children.Add(colorBar);
                itemStack.Children.Add(contentStack);

                var innerStack = new StackLayout
                {
                    Spacing = 0
                };
                innerStack.Children.Add(itemStack);

                var separator = new BoxView
                {
                    BackgroundColor = GetResourceColor("BlueLight"),
                    HeightRequest = 1,
                    Margin = new Thickness(10, 0)
                };

                var outerStack = new StackLayout
                {
                    Spacing = 0
                };
                outerStack.Children.Add(innerStack);
                outerStack.Children.Add(separator);

                return new ViewCell
                {
                    View = outerStack
                };
            });
        }

        /// <summary>
        /// Throws if the key is in neither dictionary, because the application dictionary's indexer
        /// is used without a check. The cast also throws if the stored value is not a Color.
        /// </summary>
        private Color GetResourceColor(string key)
        {
            // The page's Resources is checked for null before TryGetValue; a key defined on the
            // page overrides the same key in the application.
            if (Resources != null && Resources.TryGetValue(key, out var value))
            {
                return (Color)value;
            }

            return (Color)Application.Current.Resources[key];
        }
    }
}
