/*
 * Builds the list row template in code. Each time a list needs a cell, it creates a fresh ViewCell
 * whose views bind by property name to that row's item. A three-row grid holds a bold title and a
 * tappable status icon in a full-width header, then two rows of paired detail labels made by
 * CreateDetailLabel. Colors are looked up in the App's resource dictionary as each cell is built,
 * so those keys must exist by then.
 */
using Xamarin.Forms;
using Xamarin.Forms.Xaml;
using belnetor.Mde.Next.Services;
using belnetor.Mde.Next.Data;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Hosting;
using Microsoft.Extensions.Configuration;
using Microsoft.Data.Sqlite;

namespace belnetor.Mde.Next
{
    public partial class App : Application
    {
        /// <summary>
        /// Static, so a single login flag is shared across the app; it starts false.
        /// </summary>
        public static bool IsUserLoggedIn { get; set; } = false;

        private DataTemplate CreateListItemTemplate()
        {
            // The factory lambda runs once per cell, so no view instance is shared between rows.
            return new DataTemplate(() =>
            {
                var grid = new Grid
                {
                    HorizontalOptions = LayoutOptions.CenterAndExpand,
                    Padding = new Thickness(10, 8, 20, 12),
                    Margin = new Thickness(0),
                    RowSpacing = 2
                };
                // The Star column takes the leftover width while the Auto column fits its content,
                // so long left-hand text is what gets truncated.
                grid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Star });
                grid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Auto });
                // Fixed row heights of 24, 22 and 22 keep every cell the same height whatever its
                // text.
                grid.RowDefinitions.Add(new RowDefinition { Height = new GridLength(24) });
                grid.RowDefinitions.Add(new RowDefinition { Height = new GridLength(22) });
                grid.RowDefinitions.Add(new RowDefinition { Height = new GridLength(22) });

                var header = new StackLayout { Orientation = StackOrientation.Horizontal };
                Grid.SetRow(header, 0);
                // Spanning both columns lets the header run the full row width above the detail
                // rows.
                Grid.SetColumnSpan(header, 2);

                var titleLabel = new Label
                {
                    FontSize = 18,
                    FontAttributes = FontAttributes.Bold,
                    TextColor = (Color)Resources["BlueDarkest"],
                    LineBreakMode = LineBreakMode.TailTruncation,
                    HorizontalOptions = LayoutOptions.FillAndExpand
                };
                Grid.SetRow(titleLabel, 0);
                Grid.SetColumn(titleLabel, 0);
                // Binding paths are plain strings, so renaming an item property leaves this label
                // empty rather than raising an exception.
                titleLabel.SetBinding(Label.TextProperty, "Field1");
                header.Children.Add(titleLabel);

                var statusLabel = new Label
                {
                    FontSize = 24,
                    FontFamily = "MaterialIcons",
                    VerticalOptions = LayoutOptions.Center,
                    HorizontalOptions = LayoutOptions.End
                };
                statusLabel.SetBinding(Label.TextProperty, "StatusIcon");
                statusLabel.SetBinding(Label.TextColorProperty, "StatusIconColor");
                var statusTap = new TapGestureRecognizer();
                // The recognizer shares the cell's binding context, so a tap runs the tapped
                // item's own command.
                statusTap.SetBinding(TapGestureRecognizer.CommandProperty, "ShowMessageCommand");
                statusLabel.GestureRecognizers.Add(statusTap);
                header.Children.Add(statusLabel);

                grid.Children.Add(header);

                // Arguments are path, row, column, wrap mode and end alignment. Field3 and Field5
                // sit right-aligned in the Auto column.
                grid.Children.Add(CreateDetailLabel("Field2", 1, 0, LineBreakMode.TailTruncation, false));
                grid.Children.Add(CreateDetailLabel("Field3", 1, 1, LineBreakMode.NoWrap, true));
                grid.Children.Add(CreateDetailLabel("Field4", 2, 0, LineBreakMode.TailTruncation, false));
                grid.Children.Add(CreateDetailLabel("Field5", 2, 1, LineBreakMode.NoWrap, true));

                var content = new StackLayout { HorizontalOptions = LayoutOptions.FillAndExpand };
                content.Children.Add(grid);

                var separator = new BoxView
                {
                    BackgroundColor = (Color)Resources["BlueLight"],
                    HeightRequest = 1
                };

                // Zero spacing places the 1-unit separator directly under the content.
                var root = new StackLayout { Spacing = 0 };
                root.Children.Add(content);
                root.Children.Add(separator);

                return new ViewCell { View = root };
            });
        }

        private Label CreateDetailLabel(string path, int row, int column, LineBreakMode lineBreakMode, bool alignEnd)
        {
            var label = new Label
            {
                FontSize = 16,
                TextColor = (Color)Resources["GrayDarker"],
                LineBreakMode = lineBreakMode,
                HorizontalOptions = LayoutOptions.FillAndExpand
            };
            // Only the right-column labels pass true, which aligns their text to the end edge.
            if (alignEnd)
            {
                label.HorizontalTextAlignment = TextAlignment.End;
            }
            Grid.SetRow(label, row);
            Grid.SetColumn(label, column);
            label.SetBinding(Label.TextProperty, path);
            return label;
        }
    }
}
