/*
 * Builds one list row for an item template: a ViewCell holding a vertical stack whose first child
 * is a horizontal row (an 8-unit transparent spacer beside a stack wrapping a two-by-two grid) and
 * whose second child is a 1-unit divider line. The grid shows the bound FaBelId above the bound
 * Artikelnummer, with a tappable icon label in the top-right cell. All bindings resolve against
 * each row's binding context, and colors are read from Application.Current.Resources every time a
 * row is built.
 */
using Xamarin.Forms;
using Xamarin.Forms.Internals;

namespace belnetor.Mde.Next.Views {

    public partial class PpsZeiterfassungBatchSelectFaPage: ContentPage {
        private sealed partial class ErfasstTemplateLoader {
            /// <summary>
            /// Each call creates a fresh element tree, so rows share no views; a missing resource
            /// key or a resource that is not a Color makes the call throw.
            /// </summary>
            internal object LoadDataTemplate() {
                var view44 = new BoxView();
                var rowdefinition8 = new RowDefinition();
                var rowdefinition9 = new RowDefinition();
                var columndefinition13 = new ColumnDefinition();
                var columndefinition14 = new ColumnDefinition();
                var label33 = new Label();
                string iconGlyph = "";
                var tapgesturerecognizer5 = new TapGestureRecognizer();
                var label34 = new Label();
                var label35 = new Label();
                var grid9 = new Grid();
                var stacklayout14 = new StackLayout();
                var stacklayout15 = new StackLayout();
                var boxview5 = new BoxView();
                var stacklayout16 = new StackLayout();
                var viewcell4 = new ViewCell();
                // The name scope is attached to the cell, so every row registers its own "icon"
                // label without clashing with the same name in other rows.
                var nameScope = new NameScope ();
                NameScope.SetNameScope (viewcell4, nameScope);
                ((INameScope)nameScope).RegisterName ("icon", label34);
                // An existing StyleId is kept; only an unset one is given the registered name.
                if (label34.StyleId == null)
                    label34.StyleId = "icon";
                stacklayout16.SetValue(StackLayout.SpacingProperty, 0.0);
                stacklayout16.SetValue(Xamarin.Forms.Layout.PaddingProperty, new Thickness(0.0));
                stacklayout15.SetValue(StackLayout.OrientationProperty, StackOrientation.Horizontal);
                stacklayout15.SetValue(Xamarin.Forms.Layout.PaddingProperty, new Thickness(0.0));
                stacklayout15.SetValue(View.MarginProperty, new Thickness(0.0));
                stacklayout15.SetValue(StackLayout.SpacingProperty, 0.0);
                view44.SetValue(View.MarginProperty, new Thickness(0.0));
                view44.SetValue(VisualElement.BackgroundColorProperty, Color.Transparent);
                view44.SetValue(VisualElement.WidthRequestProperty, 8.0);
                view44.SetValue(View.VerticalOptionsProperty, LayoutOptions.Fill);
                stacklayout15.Children.Add(view44);
                stacklayout14.SetValue(View.HorizontalOptionsProperty, LayoutOptions.FillAndExpand);
                stacklayout14.SetValue(Xamarin.Forms.Layout.PaddingProperty, new Thickness(0.0));
                stacklayout14.SetValue(View.MarginProperty, new Thickness(0.0));
                stacklayout14.SetValue(StackLayout.SpacingProperty, 0.0);
                grid9.SetValue(View.HorizontalOptionsProperty, LayoutOptions.FillAndExpand);
                // Padding is left 12, top 8, right 12, bottom 12, so with two fixed 25-unit rows
                // the grid is 8 + 25 + 25 + 12 = 70 units tall.
                grid9.SetValue(Xamarin.Forms.Layout.PaddingProperty, new Thickness(12, 8, 12, 12));
                grid9.SetValue(View.MarginProperty, new Thickness(0.0));
                grid9.SetValue(Grid.RowSpacingProperty, 0.0);
                rowdefinition8.SetValue(RowDefinition.HeightProperty, new GridLengthTypeConverter().ConvertFromInvariantString("25"));
                grid9.RowDefinitions.Add(rowdefinition8);
                rowdefinition9.SetValue(RowDefinition.HeightProperty, new GridLengthTypeConverter().ConvertFromInvariantString("25"));
                grid9.RowDefinitions.Add(rowdefinition9);
                // The star column takes all width left after the fixed 25-unit icon column.
                columndefinition13.SetValue(ColumnDefinition.WidthProperty, new GridLengthTypeConverter().ConvertFromInvariantString("*"));
                grid9.ColumnDefinitions.Add(columndefinition13);
                columndefinition14.SetValue(ColumnDefinition.WidthProperty, new GridLengthTypeConverter().ConvertFromInvariantString("25"));
                grid9.ColumnDefinitions.Add(columndefinition14);
                label33.SetValue(Grid.RowProperty, 0);
                label33.SetValue(Grid.ColumnProperty, 0);
                label33.SetBinding (Label.TextProperty, "FaBelId");
                // Uppercasing affects only the displayed text; the bound FaBelId value is
                // unchanged.
                label33.SetValue(Label.TextTransformProperty, TextTransform.Uppercase);
                label33.SetValue(Label.FontAttributesProperty, new FontAttributesConverter().ConvertFromInvariantString("Bold"));
                label33.SetValue(Label.FontSizeProperty, 16.0);
                label33.TextColor = (Color)Application.Current.Resources["BlueDarkest"];
                label33.SetValue(View.VerticalOptionsProperty, LayoutOptions.Center);
                grid9.Children.Add(label33);
                label34.SetValue(Grid.RowProperty, 0);
                label34.SetValue(Grid.ColumnProperty, 1);
                label34.SetValue(Label.TextProperty, iconGlyph);
                label34.TextColor = (Color)Application.Current.Resources["GrayDarker"];
                label34.SetValue(Label.FontSizeProperty, 24.0);
                label34.SetValue(Label.FontFamilyProperty, "MaterialIcons");
                label34.SetValue(View.VerticalOptionsProperty, LayoutOptions.Center);
                // Visibility follows ErfassungMode, which must be a bool on the item; while it is
                // false the icon is hidden and cannot be tapped.
                label34.SetBinding (VisualElement.IsVisibleProperty, "ErfassungMode");
                // The command is looked up on the row's item, not on the page, and no
                // CommandParameter is set, so the command is invoked with a null parameter.
                tapgesturerecognizer5.SetBinding (TapGestureRecognizer.CommandProperty, "DeleteItemCommand");
                label34.GestureRecognizers.Add(tapgesturerecognizer5);
                grid9.Children.Add(label34);
                label35.SetValue(Grid.RowProperty, 1);
                label35.SetValue(Grid.ColumnProperty, 0);
                label35.SetBinding (Label.TextProperty, "Artikelnummer");
                label35.SetValue(Label.FontSizeProperty, 16.0);
                label35.TextColor = (Color)Application.Current.Resources["BlueDarkest"];
                // Tail truncation keeps a long article number on one line inside its 25-unit row.
                label35.SetValue(Label.LineBreakModeProperty, LineBreakMode.TailTruncation);
                label35.SetValue(View.VerticalOptionsProperty, LayoutOptions.Center);
                grid9.Children.Add(label35);
                stacklayout14.Children.Add(grid9);
                stacklayout15.Children.Add(stacklayout14);
                stacklayout16.Children.Add(stacklayout15);
                boxview5.BackgroundColor = (Color)Application.Current.Resources["BlueLight"];
                boxview5.SetValue(VisualElement.HeightRequestProperty, 1.0);
                // The left margin of 20 equals the 8-unit spacer plus the grid's 12-unit left
                // padding, and the right margin matches the 12-unit right padding, so the divider
                // lines up with the text above it.
                boxview5.SetValue(View.MarginProperty, new Thickness(20, 0, 12, 0));
                stacklayout16.Children.Add(boxview5);
                // The finished tree is attached as the cell's content only after every child has
                // been added.
                viewcell4.View = stacklayout16;
                return viewcell4;
            }
        }
    }
}
