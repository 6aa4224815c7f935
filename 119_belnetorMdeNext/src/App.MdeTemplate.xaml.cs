/*
 * Builds, in code, the visual row for the "mdetemplate" data template. Each call creates a fresh
 * ViewCell holding a padded StackLayout, which holds a rounded Frame, which holds a two-column
 * Grid. The Grid shows an uppercase title bound to the item's Bezeichnung property and a fixed
 * icon glyph at the right edge. Colors come from the running application's resource dictionary, so
 * Application.Current and its resources must be ready before the first row is built.
 */
using Xamarin.Forms;
using Xamarin.Forms.Internals;
using Xamarin.Forms.Xaml;

namespace belnetor.Mde.Next {

    public partial class App : Xamarin.Forms.Application {

        // <DataTemplate x:Key="mdetemplate">
        private sealed partial class MdeTemplateLoader {
            /// <summary>
            /// Returns a new, unshared cell on every call, so each list row gets its own view tree.
            /// </summary>
            internal object LoadDataTemplate() {
                var viewCell = new ViewCell();
                var stackLayout = new StackLayout();
                var frame = new Frame();
                var grid = new Grid();
                var titleLabel = new Label();
                var iconLabel = new Label();

                // The name scope is attached to the cell, so looking up "frame" from inside a row
                // finds that row's frame.
                var nameScope = new NameScope();
                NameScope.SetNameScope(viewCell, nameScope);
                ((INameScope)nameScope).RegisterName("frame", frame);
                if (frame.StyleId == null) frame.StyleId = "frame";

                stackLayout.Padding = new Thickness(16, 4);
                stackLayout.HorizontalOptions = LayoutOptions.FillAndExpand;
                stackLayout.VerticalOptions = LayoutOptions.EndAndExpand;

                frame.CornerRadius = 4f;
                // The cast needs a Color stored under this key; a missing key or a value of
                // another type fails when the row is built.
                frame.BackgroundColor = (Color)Application.Current.Resources["Interactive"];

                grid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Star });
                // The star column gives the title whatever width remains after the fixed 24-unit
                // icon column.
                grid.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(24) });

                titleLabel.Padding = new Thickness(0, 0, 0, 0);
                titleLabel.Margin = new Thickness(0, 0, 0, 0);
                Grid.SetColumn(titleLabel, 0);
                // The path binding resolves against the row's BindingContext; an item without
                // Bezeichnung leaves the label without text.
                titleLabel.SetBinding(Label.TextProperty, "Bezeichnung");
                titleLabel.TextTransform = TextTransform.Uppercase;
                titleLabel.FontSize = 16d;
                titleLabel.TextColor = (Color)Application.Current.Resources["White"];
                grid.Children.Add(titleLabel);

                iconLabel.Padding = new Thickness(0, 0, 0, 0);
                iconLabel.Margin = new Thickness(0, 0, 0, 0);
                Grid.SetColumn(iconLabel, 1);
                iconLabel.Text = "\uE5CC";
                iconLabel.FontSize = 24d;
                // The glyph only shows as intended if a font registered under the name
                // MaterialIcons is available.
                iconLabel.FontFamily = "MaterialIcons";
                iconLabel.TextColor = (Color)Application.Current.Resources["White"];
                iconLabel.HorizontalOptions = LayoutOptions.End;
                iconLabel.VerticalOptions = LayoutOptions.Center;
                grid.Children.Add(iconLabel);

                // The tree is assembled inside out: the grid goes in the frame, the frame in the
                // stack layout, and the stack layout becomes the cell's view.
                frame.Content = grid;
                stackLayout.Children.Add(frame);
                viewCell.View = stackLayout;
                return viewCell;
            }
        }

        private sealed partial class ResourcesLoader {
            internal object[] parentValues;
            internal App root;

            public ResourcesLoader() {
            }
        }
    }
}
