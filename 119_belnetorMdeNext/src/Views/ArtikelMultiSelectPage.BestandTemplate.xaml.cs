/*
 * Builds, in code, the cell that shows one article in the multi-select list. Every label is bound
 * to the cell's binding context: article data through its Item property, and the selection icon
 * and colour directly. Text colours and the separator colour come from the application's
 * resources. The finished cell stacks an article number and icon row, the matchcode, a stock and
 * unit row, and a bottom separator.
 */
using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.ViewModels;
using Xamarin.Forms;
using Xamarin.Forms.Internals;

namespace belnetor.Mde.Next.Views
{
    public partial class ArtikelMultiSelectPage
    {
        #region nested types

        private sealed partial class ArtikelItemTemplate
        {
            /// <summary>
            /// Each call returns a new ViewCell, so cells never share views.
            /// </summary>
            internal object LoadDataTemplate()
            {
                var viewCell = new ViewCell();
                // The name scope is attached to the cell and the icon is registered as "icon", so
                // code can look it up by that name within this cell.
                var nameScope = new NameScope();
                NameScope.SetNameScope(viewCell, nameScope);

                var icon = new Label();
                ((INameScope)nameScope).RegisterName("icon", icon);
                // StyleId is set to "icon" only if nothing has set it already.
                if (icon.StyleId == null)
                    icon.StyleId = "icon";

                var layout = new StackLayout
                {
                    Spacing = 0,
                    Padding = new Thickness(16, 4)
                };

                var container = new StackLayout
                {
                    Orientation = StackOrientation.Horizontal
                };

                // StartAndExpand lets the number take the free width of the row, which keeps the
                // icon pinned at the right edge; long numbers are cut off at the end.
                var artikelNummer = new Label
                {
                    FontSize = 18,
                    FontAttributes = FontAttributes.Bold,
                    TextColor = GetColor("BlueDarkest"),
                    LineBreakMode = LineBreakMode.TailTruncation,
                    MinimumHeightRequest = 24,
                    HorizontalOptions = LayoutOptions.StartAndExpand
                };
                artikelNummer.SetBinding(Label.TextProperty, "Item.Artikelnummer");
                container.Children.Add(artikelNummer);

                // The icon glyph and its colour follow the context's selection state, not the
                // article, so they update when selection changes.
                icon.SetBinding(Label.TextProperty, "SelectionIconCode");
                icon.SetBinding(Label.TextColorProperty, "SelectionColor");
                icon.FontSize = 24;
                icon.FontFamily = "MaterialIcons";
                icon.VerticalOptions = LayoutOptions.Center;
                icon.HorizontalOptions = LayoutOptions.End;
                container.Children.Add(icon);
                layout.Children.Add(container);

                var matchcode = new Label
                {
                    FontSize = 16,
                    FontAttributes = FontAttributes.Bold,
                    TextColor = GetColor("GrayDarker"),
                    LineBreakMode = LineBreakMode.TailTruncation
                };
                matchcode.SetBinding(Label.TextProperty, "Item.Matchcode");
                layout.Children.Add(matchcode);

                // Stock and unit of measure sit side by side on one line.
                var mengenEinheit = new StackLayout
                {
                    Orientation = StackOrientation.Horizontal
                };

                var bestand = new Label
                {
                    FontSize = 16,
                    TextColor = GetColor("GrayDarker")
                };
                bestand.SetBinding(Label.TextProperty, "Item.BestandDisplay");
                mengenEinheit.Children.Add(bestand);

                var mengeneinheit = new Label
                {
                    FontSize = 16,
                    TextColor = GetColor("GrayDarker")
                };
                mengeneinheit.SetBinding(Label.TextProperty, "Item.Mengeneinheit");
                mengenEinheit.Children.Add(mengeneinheit);
                layout.Children.Add(mengenEinheit);

                // The one-unit-high box closes each cell as a divider line.
                var separator = new BoxView
                {
                    BackgroundColor = GetColor("BlueLight"),
                    HeightRequest = 1
                };
                layout.Children.Add(separator);

                viewCell.View = layout;
                return viewCell;
            }

            /// <summary>
            /// Application.Current must be set, and the resource under the key must be a Color, or
            /// the cast fails.
            /// </summary>
            private static Color GetColor(string key)
            {
                return (Color)Application.Current.Resources[key];
            }
        }

        #endregion
    }
}
