/*
 * Builds, in code, the list cell for one serial number entry: a colored bar on the left, the
 * serial number and a selection icon side by side, a small warning line beneath them, and a thin
 * separator at the bottom. Text, visibility and most colors come from bindings to the cell's
 * binding context, while theme colors are taken from dynamic resources. The icon is registered in
 * the cell's name scope under "icon".
 */
using Xamarin.Forms;
using Xamarin.Forms.Internals;
using Xamarin.Forms.Xaml;

namespace belnetor.Mde.Next.Views
{
    public partial class SeriennummerPage
    {
        /// <summary>
        /// Each call to LoadDataTemplate creates a new ViewCell and new controls, so no view is
        /// shared between rows.
        /// </summary>
        private sealed class SeriennummerCellTemplate
        {
            /// <summary>
            /// Builds the inner controls first, nests them into the layouts, and sets the outer
            /// stack as the cell's View as the last step.
            /// </summary>
            internal object LoadDataTemplate()
            {
                var cell = new ViewCell();
                // The name scope is attached to the cell so that the later RegisterName call lets
                // the icon be looked up by "icon" inside this cell.
                var nameScope = new NameScope();
                NameScope.SetNameScope(cell, nameScope);

                var freigabeBar = new BoxView
                {
                    Margin = new Thickness(0),
                    WidthRequest = 10d,
                    VerticalOptions = LayoutOptions.Fill
                };
                // Binding paths are plain strings resolved at runtime, so a misspelled property
                // name is not caught when compiling.
                freigabeBar.SetBinding(VisualElement.BackgroundColorProperty, "FreigabeColor");

                var seriennummerLabel = new Label
                {
                    TextTransform = TextTransform.Uppercase,
                    FontSize = 16d,
                    VerticalOptions = LayoutOptions.Center,
                    LineBreakMode = LineBreakMode.TailTruncation
                };
                seriennummerLabel.SetBinding(Label.TextProperty, "Seriennummer");
                // A dynamic resource follows changes to the "BlueDarkest" resource after the cell
                // is built.
                seriennummerLabel.SetDynamicResource(Label.TextColorProperty, "BlueDarkest");
                Grid.SetRow(seriennummerLabel, 0);
                Grid.SetColumn(seriennummerLabel, 0);

                var icon = new Label
                {
                    FontSize = 24d,
                    FontFamily = "MaterialIcons",
                    VerticalOptions = LayoutOptions.Center,
                    StyleId = "icon"
                };
                icon.SetBinding(Label.TextProperty, "SelectionIconCode");
                icon.SetBinding(Label.TextColorProperty, "SelectionColor");
                Grid.SetRow(icon, 0);
                Grid.SetColumn(icon, 1);
                ((INameScope)nameScope).RegisterName("icon", icon);

                var grid = new Grid
                {
                    HorizontalOptions = LayoutOptions.CenterAndExpand,
                    Padding = new Thickness(10d, 8d, 12d, 12d),
                    Margin = new Thickness(0),
                    RowSpacing = 0d
                };
                // One row of fixed height 25; the star column takes the rest of the width for the
                // serial number, whose tail is truncated when too long, and the fixed 25-wide
                // column holds the icon.
                grid.RowDefinitions.Add(new RowDefinition { Height = new GridLength(25d) });
                grid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Star });
                grid.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(25d) });
                grid.Children.Add(seriennummerLabel);
                grid.Children.Add(icon);

                var warningLabel = new Label
                {
                    Text = "Nicht in bestand",
                    FontSize = 10d,
                    FontAttributes = FontAttributes.Bold,
                    Padding = new Thickness(0),
                    Margin = new Thickness(10d, 0d)
                };
                warningLabel.SetDynamicResource(Label.TextColorProperty, "GrayDarker");
                // Hidden elements take no layout space, so rows without the warning stay as tall
                // as the grid alone.
                warningLabel.SetBinding(VisualElement.IsVisibleProperty, "NotInBestandWarning");

                var contentStack = new StackLayout
                {
                    HorizontalOptions = LayoutOptions.FillAndExpand,
                    Padding = new Thickness(0),
                    Margin = new Thickness(0),
                    Spacing = 0d
                };
                contentStack.Children.Add(grid);
                contentStack.Children.Add(warningLabel);

                // Horizontal row: the 10-wide bar first, then the content stack, which expands
                // into the remaining width.
                var rowStack = new StackLayout
                {
                    Orientation = StackOrientation.Horizontal,
                    Padding = new Thickness(0),
                    Margin = new Thickness(0),
                    Spacing = 0d
                };
                rowStack.Children.Add(freigabeBar);
                rowStack.Children.Add(contentStack);

                // The 1-unit line is inset 20 on the left and 12 on the right.
                var separator = new BoxView
                {
                    HeightRequest = 1d,
                    Margin = new Thickness(20d, 0d, 12d, 0d)
                };
                separator.SetDynamicResource(VisualElement.BackgroundColorProperty, "BlueLight");

                // Zero spacing puts the separator directly under the row.
                var rootStack = new StackLayout
                {
                    Spacing = 0d,
                    Padding = new Thickness(0)
                };
                rootStack.Children.Add(rowStack);
                rootStack.Children.Add(separator);

                cell.View = rootStack;
                return cell;
            }
        }
    }
}
