/*
 * Builds a list cell entirely in code: a ViewCell whose nested stack layouts hold a two-row grid,
 * with the serial number on top and a captioned colli count below, followed by a thin divider
 * line. The item-specific bindings (ShowListItem, ColliRowHeight, Seriennummer, ColliAnzahl)
 * resolve against the cell's binding context. Text and divider colors are set as dynamic
 * resources, so they follow later changes to those resource entries.
 */
using Xamarin.CommunityToolkit.Extensions;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace belnetor.Mde.Next.Views {
    public partial class BelegPositiondetailsPage : global::Xamarin.Forms.TabbedPage {
        private sealed partial class SeriennummerColliTemplateLoader {
            /// <summary>
            /// Every call constructs a new ViewCell and element tree, so no views are shared
            /// between cells.
            /// </summary>
            internal object LoadDataTemplate() {
                var viewCell = new ViewCell();

                var cellLayout = new StackLayout { Spacing = 0D };
                var contentLayout = new StackLayout { Spacing = 0D };

                var itemLayout = new StackLayout {
                    Orientation = StackOrientation.Horizontal,
                    Padding = new Thickness(0D),
                    Margin = new Thickness(0D)
                };
                // Only this inner horizontal layout is bound to ShowListItem, so when it is false
                // the grid disappears but the divider added later to cellLayout stays visible.
                itemLayout.SetBinding(VisualElement.IsVisibleProperty, "ShowListItem");

                var itemContent = new StackLayout { HorizontalOptions = LayoutOptions.FillAndExpand };

                var grid = new Grid {
                    HorizontalOptions = LayoutOptions.CenterAndExpand,
                    Padding = new Thickness(10D, 8D, 20D, 12D),
                    Margin = new Thickness(0D),
                    RowSpacing = 2D
                };
                // The first row has a fixed height of 22 for the serial number, while the second
                // row's height comes from the item's ColliRowHeight, so each item controls how
                // much space the colli line gets.
                grid.RowDefinitions.Add(new RowDefinition { Height = new GridLength(22D) });
                var colliRow = new RowDefinition();
                colliRow.SetBinding(RowDefinition.HeightProperty, "ColliRowHeight");
                grid.RowDefinitions.Add(colliRow);
                grid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Star });
                grid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Star });

                var serialLabel = new Label {
                    TextTransform = TextTransform.Uppercase,
                    FontSize = 18D,
                    FontAttributes = FontAttributes.Bold,
                    LineBreakMode = LineBreakMode.TailTruncation,
                    HorizontalOptions = LayoutOptions.EndAndExpand
                };
                Grid.SetRow(serialLabel, 0);
                Grid.SetColumn(serialLabel, 0);
                // Spanning both star-sized columns gives the serial number the full grid width
                // before tail truncation applies.
                Grid.SetColumnSpan(serialLabel, 2);
                serialLabel.SetBinding(Label.TextProperty, "Seriennummer");
                serialLabel.SetDynamicResource(Label.TextColorProperty, "BlueDarkest");
                grid.Children.Add(serialLabel);

                var colliCaptionLabel = new Label { FontSize = 16D };
                Grid.SetRow(colliCaptionLabel, 1);
                Grid.SetColumn(colliCaptionLabel, 0);
                var colliCaption = new TranslateExtension { Text = "CaptionColliAnzahl" };
                // The caption text comes from the binding the TranslateExtension produces for the
                // key "CaptionColliAnzahl", not from a property of the item.
                colliCaptionLabel.SetBinding(Label.TextProperty, ((IMarkupExtension<BindingBase>)colliCaption).ProvideValue(null));
                colliCaptionLabel.SetDynamicResource(Label.TextColorProperty, "GrayDarker");
                grid.Children.Add(colliCaptionLabel);

                var colliLabel = new Label {
                    FontSize = 16D,
                    LineBreakMode = LineBreakMode.NoWrap,
                    HorizontalOptions = LayoutOptions.FillAndExpand,
                    HorizontalTextAlignment = TextAlignment.Start
                };
                Grid.SetRow(colliLabel, 1);
                Grid.SetColumn(colliLabel, 1);
                Grid.SetColumnSpan(colliLabel, 2);
                colliLabel.SetBinding(Label.TextProperty, "ColliAnzahl");
                colliLabel.SetDynamicResource(Label.TextColorProperty, "BlueDarkest");
                grid.Children.Add(colliLabel);

                // The grid is nested as itemContent, then itemLayout, then contentLayout, then
                // cellLayout, and the visibility binding sits on itemLayout within that chain.
                itemContent.Children.Add(grid);
                itemLayout.Children.Add(itemContent);
                contentLayout.Children.Add(itemLayout);
                cellLayout.Children.Add(contentLayout);

                // The 1-unit-high BoxView, inset 10 on each side, acts as a separator under each
                // cell.
                var divider = new BoxView {
                    HeightRequest = 1D,
                    Margin = new Thickness(10D, 0D)
                };
                divider.SetDynamicResource(VisualElement.BackgroundColorProperty, "BlueLight");
                cellLayout.Children.Add(divider);

                // cellLayout becomes the cell's root view, so the divider always renders beneath
                // the content.
                viewCell.View = cellLayout;
                return viewCell;
            }
        }
    }
}
