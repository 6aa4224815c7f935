/*
 * Builds in code the list cell for one colli item: a four-row, three-column grid of captions and
 * bound values, plus a split icon and a delete icon whose taps run commands from the item.
 * LoadDataTemplate assembles the grid and wraps it with a separator line under it in a ViewCell.
 * CreateCaption and CreateValue make the labels and place them in the grid. Translate and
 * ResourceColor supply translated caption text and colors from the app resources.
 */
using Xamarin.CommunityToolkit.Extensions;
using Xamarin.Forms;
using Xamarin.Forms.Internals;
using Xamarin.Forms.Xaml;

namespace belnetor.Mde.Next.Views
{
    public partial class ErfassungColliPage : ContentPage
    {
        private sealed partial class ColliCellLoader
        {
            /// <summary>
            /// Returns a new ViewCell on every call, so each row gets its own controls. All
            /// bindings resolve against the item set as the cell's BindingContext.
            /// </summary>
            internal object LoadDataTemplate()
            {
                var grid = new Grid
                {
                    HorizontalOptions = LayoutOptions.StartAndExpand,
                    Padding = new Thickness(12, 8, 12, 12),
                    Margin = new Thickness(0),
                    RowSpacing = 0
                };
                // Rows alternate a 12-unit caption line and a 24-unit value line. Row 0 holds the
                // captions and row 1 the values for number and weight; rows 2 and 3 do the same
                // for charge or serial number.
                grid.RowDefinitions.Add(new RowDefinition { Height = 12 });
                grid.RowDefinitions.Add(new RowDefinition { Height = 24 });
                grid.RowDefinitions.Add(new RowDefinition { Height = 12 });
                grid.RowDefinitions.Add(new RowDefinition { Height = 24 });
                // Column 0 is 60 wide and holds the number and the split icon. Column 2 is 30 wide
                // for the delete icon, and the star column takes the rest.
                grid.ColumnDefinitions.Add(new ColumnDefinition { Width = 60 });
                grid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Star });
                grid.ColumnDefinitions.Add(new ColumnDefinition { Width = 30 });

                grid.Children.Add(CreateCaption("CaptionNummer", 0, 0, 1));
                grid.Children.Add(CreateCaption("CaptionGewicht", 0, 1, 1));
                grid.Children.Add(CreateValue("Number", 1, 0, 1));
                grid.Children.Add(CreateValue("Weight", 1, 1, 1));

                var splitIcon = new Label
                {
                    StyleId = "splitIcon",
                    Rotation = 90,
                    Text = "\uE0B6",
                    TextColor = ResourceColor("BlueDarkest"),
                    FontSize = 24,
                    FontFamily = "MaterialIcons",
                    VerticalOptions = LayoutOptions.Center,
                    HorizontalOptions = LayoutOptions.Start
                };
                // The split icon spans rows 2 and 3 in column 0, so it sits beside the
                // charge/serial block.
                Grid.SetRow(splitIcon, 2);
                Grid.SetRowSpan(splitIcon, 2);
                Grid.SetColumn(splitIcon, 0);
                var splitTap = new TapGestureRecognizer();
                // The path is relative to the item, so each item must expose SplitItemCommand;
                // otherwise the tap does nothing.
                splitTap.SetBinding(TapGestureRecognizer.CommandProperty, "SplitItemCommand");
                splitIcon.GestureRecognizers.Add(splitTap);
                grid.Children.Add(splitIcon);

                // The charge and serial captions occupy the same cell (row 2, columns 1 to 2). The
                // visibility bindings decide which one shows; if both flags are true they overlap.
                var chargeCaption = CreateCaption("CaptionCharge", 2, 1, 2);
                chargeCaption.SetBinding(VisualElement.IsVisibleProperty, "ChargenummerVisible");
                grid.Children.Add(chargeCaption);

                var serialCaption = CreateCaption("CaptionSerien", 2, 1, 2);
                serialCaption.SetBinding(VisualElement.IsVisibleProperty, "SeriennummerVisible");
                grid.Children.Add(serialCaption);

                var chargeValue = CreateValue("Chargenummer", 3, 1, 2);
                // Tail truncation keeps long numbers on one line inside the fixed 24-unit row.
                chargeValue.LineBreakMode = LineBreakMode.TailTruncation;
                chargeValue.SetBinding(VisualElement.IsVisibleProperty, "ChargenummerVisible");
                grid.Children.Add(chargeValue);

                var serialValue = CreateValue("Seriennummer", 3, 1, 2);
                serialValue.LineBreakMode = LineBreakMode.TailTruncation;
                serialValue.SetBinding(VisualElement.IsVisibleProperty, "SeriennummerVisible");
                grid.Children.Add(serialValue);

                var deleteIcon = new Label
                {
                    StyleId = "deleteIcon",
                    Text = "\uE92E",
                    TextColor = ResourceColor("BlueDarkest"),
                    FontSize = 24,
                    FontFamily = "MaterialIcons",
                    VerticalOptions = LayoutOptions.Center,
                    HorizontalOptions = LayoutOptions.End
                };
                // No row is set, so the icon starts at row 0 and spans rows 0 and 1 beside the
                // weight column.
                Grid.SetRowSpan(deleteIcon, 2);
                Grid.SetColumn(deleteIcon, 2);
                var deleteTap = new TapGestureRecognizer();
                deleteTap.SetBinding(TapGestureRecognizer.CommandProperty, "DeleteItemCommand");
                deleteIcon.GestureRecognizers.Add(deleteTap);
                grid.Children.Add(deleteIcon);

                var content = new StackLayout
                {
                    HorizontalOptions = LayoutOptions.FillAndExpand,
                    Padding = new Thickness(0),
                    Margin = new Thickness(0),
                    Spacing = 0
                };
                content.Children.Add(grid);

                // The one-unit line under the grid is inset 12 on each side, matching the grid's
                // horizontal padding.
                var separator = new BoxView
                {
                    BackgroundColor = ResourceColor("BlueLight"),
                    HeightRequest = 1,
                    Margin = new Thickness(12, 0, 12, 0)
                };

                var root = new StackLayout
                {
                    Spacing = 0,
                    Padding = new Thickness(0)
                };
                root.Children.Add(content);
                root.Children.Add(separator);

                var cell = new ViewCell();
                // The icons are registered in a name scope on the cell so they can be found by
                // name within this cell, for example with FindByName.
                INameScope nameScope = new NameScope();
                NameScope.SetNameScope(cell, nameScope);
                nameScope.RegisterName("splitIcon", splitIcon);
                nameScope.RegisterName("deleteIcon", deleteIcon);
                cell.View = root;
                return cell;
            }

            /// <summary>
            /// Gives a 10-point gray label whose text comes from the translation binding for
            /// textKey, placed at the given grid row, column and span.
            /// </summary>
            private static Label CreateCaption(string textKey, int row, int column, int columnSpan)
            {
                var label = new Label
                {
                    FontSize = 10,
                    TextColor = ResourceColor("Gray"),
                    VerticalOptions = LayoutOptions.Center,
                    HorizontalOptions = LayoutOptions.StartAndExpand
                };
                label.SetBinding(Label.TextProperty, Translate(textKey));
                Grid.SetRow(label, row);
                Grid.SetColumn(label, column);
                Grid.SetColumnSpan(label, columnSpan);
                return label;
            }

            /// <summary>
            /// Works like CreateCaption, but the 16-point text binds directly to the item property
            /// named by path.
            /// </summary>
            private static Label CreateValue(string path, int row, int column, int columnSpan)
            {
                var label = new Label
                {
                    FontSize = 16,
                    TextColor = ResourceColor("BlueDarkest"),
                    VerticalOptions = LayoutOptions.Center,
                    HorizontalOptions = LayoutOptions.StartAndExpand
                };
                label.SetBinding(Label.TextProperty, path);
                Grid.SetRow(label, row);
                Grid.SetColumn(label, column);
                Grid.SetColumnSpan(label, columnSpan);
                return label;
            }

            private static BindingBase Translate(string key)
            {
                // The extension's ProvideValue is called with a null service provider, and the
                // result is used as the binding for the label text.
                return ((IMarkupExtension<BindingBase>)new TranslateExtension { Text = key }).ProvideValue(null);
            }

            private static Color ResourceColor(string key)
            {
                // Requires Application.Current to be set. A missing key makes the dictionary
                // indexer throw, and a value that isn't a Color makes the cast throw.
                return (Color)Application.Current.Resources[key];
            }
        }
    }
}
