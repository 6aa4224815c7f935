/*
 * Builds, in code, the cell shown for each batch ("Charge") entry on the position details page.
 * LoadDataTemplate creates a fresh ViewCell tree on every call. Its labels bind to properties of
 * the row's binding context, and its captions come from translation bindings. Colors are looked up
 * by key through GetResourceColor, which checks parentValues first and then the application
 * resources, so the cell can pick up page-level overrides.
 */
using Xamarin.CommunityToolkit.Extensions;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace belnetor.Mde.Next.Views
{
    public partial class BelegPositiondetailsPage : TabbedPage
    {
        private sealed partial class ChargenTemplateLoader
        {
            /// <summary>
            /// Returns a new cell tree on every call, so no controls are shared between rows. The
            /// result is typed as object and is a ViewCell whose View is the outer stack.
            /// </summary>
            internal object LoadDataTemplate()
            {
                var viewCell = new ViewCell();

                var outerStack = new StackLayout { Spacing = 0 };
                var innerStack = new StackLayout { Spacing = 0 };

                var itemStack = new StackLayout
                {
                    Orientation = StackOrientation.Horizontal,
                    Padding = new Thickness(0),
                    Margin = new Thickness(0)
                };
                // Only the item content is hidden through ShowListItem. The separator is added to
                // the outer stack later, so it stays visible even when the item is hidden.
                itemStack.SetBinding(VisualElement.IsVisibleProperty, new Binding("ShowListItem"));

                var contentStack = new StackLayout { HorizontalOptions = LayoutOptions.FillAndExpand };

                // The fixed heights of the first three rows (22, 20, 20) keep the layout the same
                // from row to row regardless of the label text.
                var grid = new Grid
                {
                    HorizontalOptions = LayoutOptions.CenterAndExpand,
                    Padding = new Thickness(10, 8, 20, 12),
                    Margin = new Thickness(0),
                    RowSpacing = 2
                };
                grid.RowDefinitions.Add(new RowDefinition { Height = new GridLength(22) });
                grid.RowDefinitions.Add(new RowDefinition { Height = new GridLength(20) });
                grid.RowDefinitions.Add(new RowDefinition { Height = new GridLength(20) });
                // The fourth row's height is bound to the item's ColliRowHeight instead of being
                // fixed, so each item sets how much space its colli caption and value get.
                var colliRow = new RowDefinition();
                colliRow.SetBinding(RowDefinition.HeightProperty, new Binding("ColliRowHeight"));
                grid.RowDefinitions.Add(colliRow);
                // Column 0 sizes to the widest caption, and column 1 takes all remaining width for
                // the values.
                grid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Auto });
                grid.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(1, GridUnitType.Star) });

                // The batch label spans both columns as the header line. Because of
                // TailTruncation, long values are cut with an ellipsis rather than wrapping into
                // the next fixed-height row.
                var chargeLabel = new Label();
                Grid.SetRow(chargeLabel, 0);
                Grid.SetColumn(chargeLabel, 0);
                Grid.SetColumnSpan(chargeLabel, 2);
                chargeLabel.SetBinding(Label.TextProperty, new Binding("Charge"));
                chargeLabel.TextTransform = TextTransform.Uppercase;
                chargeLabel.FontSize = 18;
                chargeLabel.FontAttributes = FontAttributes.Bold;
                chargeLabel.TextColor = GetResourceColor("BlueDarkest");
                chargeLabel.LineBreakMode = LineBreakMode.TailTruncation;
                chargeLabel.HorizontalOptions = LayoutOptions.FillAndExpand;
                grid.Children.Add(chargeLabel);

                var verfallsdatumCaptionLabel = new Label();
                Grid.SetRow(verfallsdatumCaptionLabel, 1);
                Grid.SetColumn(verfallsdatumCaptionLabel, 0);
                // The caption text comes from a translation binding rather than a literal, so it
                // is resolved through the binding system.
                verfallsdatumCaptionLabel.SetBinding(Label.TextProperty, Translate("CaptionVerfallsdatum"));
                verfallsdatumCaptionLabel.FontSize = 16;
                verfallsdatumCaptionLabel.TextColor = GetResourceColor("GrayDarker");
                grid.Children.Add(verfallsdatumCaptionLabel);

                var verfallsdatumLabel = new Label();
                Grid.SetRow(verfallsdatumLabel, 1);
                Grid.SetColumn(verfallsdatumLabel, 1);
                Grid.SetColumnSpan(verfallsdatumLabel, 2);
                // The format gives a two-digit day and month and a four-digit year, separated by
                // dots.
                verfallsdatumLabel.SetBinding(Label.TextProperty, new Binding("Verfallsdatum", stringFormat: "{0:dd.MM.yyyy}"));
                verfallsdatumLabel.FontSize = 16;
                verfallsdatumLabel.TextColor = GetResourceColor("BlueDarkest");
                verfallsdatumLabel.LineBreakMode = LineBreakMode.NoWrap;
                verfallsdatumLabel.HorizontalOptions = LayoutOptions.FillAndExpand;
                verfallsdatumLabel.HorizontalTextAlignment = TextAlignment.Start;
                grid.Children.Add(verfallsdatumLabel);

                var mengeCaptionLabel = new Label();
                Grid.SetRow(mengeCaptionLabel, 2);
                Grid.SetColumn(mengeCaptionLabel, 0);
                // Unlike the other captions, this one is bound to the item's MengeDisplayCaption,
                // so each item supplies its own quantity caption.
                mengeCaptionLabel.SetBinding(Label.TextProperty, new Binding("MengeDisplayCaption"));
                mengeCaptionLabel.FontSize = 16;
                mengeCaptionLabel.TextColor = GetResourceColor("GrayDarker");
                grid.Children.Add(mengeCaptionLabel);

                var mengeLabel = new Label();
                Grid.SetRow(mengeLabel, 2);
                Grid.SetColumn(mengeLabel, 1);
                Grid.SetColumnSpan(mengeLabel, 2);
                mengeLabel.SetBinding(Label.TextProperty, new Binding("MengeDisplay"));
                mengeLabel.FontSize = 16;
                mengeLabel.TextColor = GetResourceColor("BlueDarkest");
                mengeLabel.LineBreakMode = LineBreakMode.NoWrap;
                mengeLabel.HorizontalOptions = LayoutOptions.FillAndExpand;
                mengeLabel.HorizontalTextAlignment = TextAlignment.Start;
                grid.Children.Add(mengeLabel);

                var colliCaptionLabel = new Label();
                Grid.SetRow(colliCaptionLabel, 3);
                Grid.SetColumn(colliCaptionLabel, 0);
                colliCaptionLabel.SetBinding(Label.TextProperty, Translate("CaptionColliAnzahl"));
                colliCaptionLabel.FontSize = 16;
                colliCaptionLabel.TextColor = GetResourceColor("GrayDarker");
                grid.Children.Add(colliCaptionLabel);

                var colliLabel = new Label();
                Grid.SetRow(colliLabel, 3);
                Grid.SetColumn(colliLabel, 1);
                Grid.SetColumnSpan(colliLabel, 2);
                colliLabel.SetBinding(Label.TextProperty, new Binding("Colli"));
                colliLabel.FontSize = 16;
                colliLabel.TextColor = GetResourceColor("BlueDarkest");
                colliLabel.LineBreakMode = LineBreakMode.NoWrap;
                colliLabel.HorizontalOptions = LayoutOptions.FillAndExpand;
                colliLabel.HorizontalTextAlignment = TextAlignment.Start;
                grid.Children.Add(colliLabel);

                contentStack.Children.Add(grid);
                itemStack.Children.Add(contentStack);
                innerStack.Children.Add(itemStack);
                outerStack.Children.Add(innerStack);

                // A 1-unit-high line, inset by 10 on the left and right, sits below each entry.
                var separator = new BoxView
                {
                    BackgroundColor = GetResourceColor("BlueLight"),
                    HeightRequest = 1,
                    Margin = new Thickness(10, 0)
                };
                outerStack.Children.Add(separator);

                viewCell.View = outerStack;
                return viewCell;
            }

            /// <summary>
            /// Uses TranslateExtension directly through its markup-extension interface, passing no
            /// service provider, and returns the binding it produces.
            /// </summary>
            private static BindingBase Translate(string text)
            {
                return ((IMarkupExtension<BindingBase>)new TranslateExtension { Text = text }).ProvideValue(null);
            }

            /// <summary>
            /// Walks parentValues in order and returns the first match found in the Resources of a
            /// VisualElement. Non-VisualElement entries and elements without Resources are skipped.
            /// A matching value that is not a Color fails at the cast.
            /// </summary>
            private Color GetResourceColor(string key)
            {
                if (parentValues != null)
                {
                    foreach (var parent in parentValues)
                    {
                        if (parent is VisualElement element && element.Resources != null && element.Resources.TryGetValue(key, out var value))
                            return (Color)value;
                    }
                }
                // Falls back to the application-wide dictionary when parentValues is null or none
                // of its elements defines the key. A key missing here as well makes the indexer
                // throw instead of returning a default color.
                return (Color)Application.Current.Resources[key];
            }
        }
    }
}
