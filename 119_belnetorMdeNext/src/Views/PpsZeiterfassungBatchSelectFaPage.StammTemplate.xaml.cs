/*
 * Builds, in code, the list cell for one row: a ViewCell whose view is a vertical stack holding a
 * horizontal row and a thin separator line. The row pairs a narrow colored bar with a two-by-two
 * grid showing FaBelId, a selection icon and Artikelnummer. All changing text and colors come from
 * bindings against the cell's BindingContext. Fixed colors are read from the BlueDarkest and
 * BlueLight entries in Application.Current.Resources, so those keys must exist and hold Color
 * values, or the lookup or cast throws.
 */
using Xamarin.Forms;
using Xamarin.Forms.Internals;

namespace belnetor.Mde.Next.Views
{
    public partial class PpsZeiterfassungBatchSelectFaPage
    {
        private sealed partial class StammTemplateLoader
        {
            /// <summary>
            /// Each call builds a complete new tree and caches nothing, so every row gets its own
            /// controls and bindings.
            /// </summary>
            internal object LoadDataTemplate()
            {
                var viewCell = new ViewCell();
                // Each cell gets its own name scope because registering "icon" twice in one shared
                // scope would throw.
                INameScope nameScope = new NameScope();
                NameScope.SetNameScope(viewCell, nameScope);
                var stackLayout3 = new StackLayout() { Spacing = 0, Padding = new Thickness(0) };
                var stackLayout4 = new StackLayout() { Orientation = StackOrientation.Horizontal, Padding = new Thickness(0), Margin = new Thickness(0), Spacing = 0 };
                var boxView = new BoxView() { Margin = new Thickness(0) };
                // The bar is 10 units wide with vertical Fill, so its bound color spans the full
                // row height.
                boxView.SetBinding(VisualElement.BackgroundColorProperty, "FreigabeColor");
                boxView.WidthRequest = 10;
                boxView.VerticalOptions = LayoutOptions.Fill;
                stackLayout4.Children.Add(boxView);
                var stackLayout5 = new StackLayout() { HorizontalOptions = LayoutOptions.FillAndExpand, Padding = new Thickness(0), Margin = new Thickness(0), Spacing = 0 };
                var grid = new Grid() { HorizontalOptions = LayoutOptions.FillAndExpand, Padding = new Thickness(10, 8, 12, 12), Margin = new Thickness(0), RowSpacing = 0 };
                // Rows are fixed at 25 units. Column 0 is star-sized and takes whatever width the
                // 25-unit icon column leaves: a 300-wide grid minus 22 units of horizontal padding
                // leaves 278, so column 0 gets 253.
                grid.RowDefinitions.Add(new RowDefinition() { Height = (GridLength)new GridLengthTypeConverter().ConvertFromInvariantString("25") });
                grid.RowDefinitions.Add(new RowDefinition() { Height = (GridLength)new GridLengthTypeConverter().ConvertFromInvariantString("25") });
                grid.ColumnDefinitions.Add(new ColumnDefinition() { Width = (GridLength)new GridLengthTypeConverter().ConvertFromInvariantString("*") });
                grid.ColumnDefinitions.Add(new ColumnDefinition() { Width = (GridLength)new GridLengthTypeConverter().ConvertFromInvariantString("25") });
                var label = new Label() { TextTransform = TextTransform.Uppercase, FontAttributes = (FontAttributes)new FontAttributesConverter().ConvertFromInvariantString("Bold"), FontSize = 16 };
                Grid.SetRow(label, 0);
                Grid.SetColumn(label, 0);
                label.SetBinding(Label.TextProperty, "FaBelId");
                label.TextColor = (Color)Application.Current.Resources["BlueDarkest"];
                label.VerticalOptions = LayoutOptions.Center;
                grid.Children.Add(label);
                var label2 = new Label() { FontFamily = "MaterialIcons", FontSize = 24 };
                nameScope.RegisterName("icon", label2);
                label2.StyleId = "icon";
                Grid.SetRow(label2, 0);
                Grid.SetColumn(label2, 1);
                // Both the glyph and its color are bound, so the icon follows changes to
                // SelectionIconCode and SelectionColor on the item.
                label2.SetBinding(Label.TextProperty, "SelectionIconCode");
                label2.SetBinding(Label.TextColorProperty, "SelectionColor");
                label2.VerticalOptions = LayoutOptions.Center;
                grid.Children.Add(label2);
                var label3 = new Label() { FontSize = 16 };
                Grid.SetRow(label3, 1);
                Grid.SetColumn(label3, 0);
                label3.SetBinding(Label.TextProperty, "Artikelnummer");
                label3.TextColor = (Color)Application.Current.Resources["BlueDarkest"];
                // Tail truncation keeps long values on one line so the text fits the fixed 25-unit
                // row.
                label3.LineBreakMode = LineBreakMode.TailTruncation;
                label3.VerticalOptions = LayoutOptions.Center;
                grid.Children.Add(label3);
                stackLayout5.Children.Add(grid);
                stackLayout4.Children.Add(stackLayout5);
                stackLayout3.Children.Add(stackLayout4);
                // The separator is 1 unit high and inset 20 units on the left and 12 on the right.
                var boxView2 = new BoxView() { Margin = new Thickness(20, 0, 12, 0), };
                boxView2.BackgroundColor = (Color)Application.Current.Resources["BlueLight"];
                boxView2.HeightRequest = 1;
                stackLayout3.Children.Add(boxView2);
                viewCell.View = stackLayout3;
                return viewCell;
            }
        }
    }
}
