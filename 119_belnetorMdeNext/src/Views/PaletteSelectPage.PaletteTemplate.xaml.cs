/*
 * Builds, in code, the visual tree for one palette list row as a ViewCell whose controls bind to
 * properties of the row's binding context. LoadPaletteItemTemplate nests stack layouts and a
 * two-row detail grid. It relies on three helpers: CreateBoundLabel for data-bound text,
 * CreateCaptionLabel for translated captions and AddGridCell for placing groups of labels into
 * grid cells. Every colour comes from GetColorResource, which looks in the page's resources before
 * the application's.
 */
using belnetor.Mde.Next.ViewModels;
using Xamarin.CommunityToolkit.Extensions;
using Xamarin.Forms;
using Xamarin.Forms.Internals;
using Xamarin.Forms.Xaml;

namespace belnetor.Mde.Next.Views
{
    public partial class PaletteSelectPage : ContentPage
    {
        /// <summary>
        /// The object return type matches the Func&lt;object&gt; signature that a DataTemplate
        /// constructor accepts, so each call produces a fresh, independent row.
        /// </summary>
        private object LoadPaletteItemTemplate()
        {
            var cell = new ViewCell();
            // Each cell gets its own name scope, so the "icon" name registered below never
            // collides between rows.
            INameScope nameScope = new NameScope();
            NameScope.SetNameScope(cell, nameScope);

            var rootLayout = new StackLayout();

            var itemLayout = new StackLayout
            {
                Orientation = StackOrientation.Horizontal,
                Padding = new Thickness(0),
                Margin = new Thickness(0)
            };
            // Only the item row is hidden when ShowListItem is false; the separator added to
            // rootLayout further down stays visible.
            itemLayout.SetBinding(VisualElement.IsVisibleProperty, "ShowListItem");

            var releaseMarker = new BoxView
            {
                Margin = new Thickness(0),
                WidthRequest = 10,
                VerticalOptions = LayoutOptions.Fill
            };
            // A 10-unit-wide strip on the left edge whose colour comes from the row's data.
            releaseMarker.SetBinding(VisualElement.BackgroundColorProperty, "FreigabeColor");
            itemLayout.Children.Add(releaseMarker);

            var indent = new BoxView
            {
                Margin = new Thickness(0),
                BackgroundColor = Color.Transparent,
                VerticalOptions = LayoutOptions.Fill
            };
            // The bound value is used directly as the indent width in device-independent units, so
            // a value of 20 shifts the content 20 units to the right.
            indent.SetBinding(VisualElement.WidthRequestProperty, "HierarchiePositionIndex");
            itemLayout.Children.Add(indent);

            var contentLayout = new StackLayout
            {
                HorizontalOptions = LayoutOptions.FillAndExpand,
                Padding = new Thickness(6, 8, 12, 0)
            };

            var headerLayout = new StackLayout { Orientation = StackOrientation.Horizontal };
            // CreateBoundLabel sets only font size and colour, so the header styling is applied
            // afterwards.
            var articleLabel = CreateBoundLabel("Artikelnummer", 18, "BlueDarkest");
            articleLabel.FontAttributes = FontAttributes.Bold;
            articleLabel.LineBreakMode = LineBreakMode.TailTruncation;
            articleLabel.MinimumHeightRequest = 24;
            articleLabel.HorizontalOptions = LayoutOptions.StartAndExpand;
            headerLayout.Children.Add(articleLabel);

            var iconLabel = new Label
            {
                FontSize = 24,
                FontFamily = "MaterialIcons",
                VerticalOptions = LayoutOptions.Center,
                HorizontalOptions = LayoutOptions.End,
                StyleId = "icon"
            };
            iconLabel.SetBinding(Label.TextProperty, "SelectionIconCode");
            iconLabel.SetBinding(Label.TextColorProperty, "SelectionColor");
            // Registering the label in the cell's own scope lets it be found by name within that
            // cell.
            nameScope.RegisterName("icon", iconLabel);
            headerLayout.Children.Add(iconLabel);
            contentLayout.Children.Add(headerLayout);

            var descriptionLayout = new StackLayout { Orientation = StackOrientation.Horizontal };
            var descriptionLabel = CreateBoundLabel("Bezeichnung1", 16, "GrayDarker");
            descriptionLabel.FontAttributes = FontAttributes.Bold;
            descriptionLabel.LineBreakMode = LineBreakMode.TailTruncation;
            descriptionLayout.Children.Add(descriptionLabel);
            contentLayout.Children.Add(descriptionLayout);

            var detailGrid = new Grid
            {
                Margin = new Thickness(0, 0, 0, 0),
                RowSpacing = 0,
                HorizontalOptions = LayoutOptions.Start
            };
            // Star weights of 0.3, 0.3 and 0.4 share the grid's width in a 30:30:40 ratio.
            detailGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(0.3, GridUnitType.Star) });
            detailGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(0.3, GridUnitType.Star) });
            detailGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(0.4, GridUnitType.Star) });
            // Fixed row heights: 18 units for the captions and 22 for the values beneath them.
            detailGrid.RowDefinitions.Add(new RowDefinition { Height = new GridLength(18) });
            detailGrid.RowDefinitions.Add(new RowDefinition { Height = new GridLength(22) });

            AddGridCell(detailGrid, 0, 0, LayoutOptions.StartAndExpand,
                CreateCaptionLabel("CaptionMenge", 12, "GrayDarker"));

            AddGridCell(detailGrid, 0, 1, LayoutOptions.StartAndExpand,
                CreateCaptionLabel("CaptionGewicht", 12, "GrayDarker"));

            var shippingUnitCaption = CreateCaptionLabel("CaptionVENummer", 12, "GrayDarker");
            // The third column aligns both its caption and its value to the right edge.
            shippingUnitCaption.HorizontalTextAlignment = TextAlignment.End;
            AddGridCell(detailGrid, 0, 2, LayoutOptions.EndAndExpand, shippingUnitCaption);

            // The quantity and its unit sit side by side inside one horizontal stack in the same
            // cell.
            AddGridCell(detailGrid, 1, 0, LayoutOptions.StartAndExpand,
                CreateBoundLabel("Menge", 16, "GrayDarker"),
                CreateBoundLabel("Mengeneinheit", 16, "GrayDarker"));

            AddGridCell(detailGrid, 1, 1, LayoutOptions.StartAndExpand,
                CreateBoundLabel("GewichtShow", 16, "GrayDarker"),
                CreateCaptionLabel("PhysikalischeGroesseGewicht", 16, "GrayDarker"));

            var shippingUnitLabel = CreateBoundLabel("VeNummer", 16, "GrayDarker");
            shippingUnitLabel.LineBreakMode = LineBreakMode.TailTruncation;
            shippingUnitLabel.HorizontalTextAlignment = TextAlignment.End;
            AddGridCell(detailGrid, 1, 2, LayoutOptions.EndAndExpand, shippingUnitLabel);

            contentLayout.Children.Add(detailGrid);
            itemLayout.Children.Add(contentLayout);
            rootLayout.Children.Add(itemLayout);

            // The separator lies outside itemLayout, so it stays visible when ShowListItem hides
            // the row content.
            var separator = new BoxView
            {
                BackgroundColor = GetColorResource("BlueLight"),
                HeightRequest = 1,
                Margin = new Thickness(10, 0)
            };
            rootLayout.Children.Add(separator);

            cell.View = rootLayout;
            return cell;
        }

        /// <summary>
        /// Wraps the children in a horizontal stack, which lets several labels share one grid cell;
        /// passing no children leaves an empty stack in that cell.
        /// </summary>
        private static void AddGridCell(Grid grid, int row, int column, LayoutOptions horizontalOptions, params View[] children)
        {
            var cellLayout = new StackLayout
            {
                Orientation = StackOrientation.Horizontal,
                HorizontalOptions = horizontalOptions
            };
            Grid.SetRow(cellLayout, row);
            Grid.SetColumn(cellLayout, column);
            foreach (var child in children)
            {
                cellLayout.Children.Add(child);
            }
            grid.Children.Add(cellLayout);
        }

        private Label CreateBoundLabel(string path, double fontSize, string colorKey)
        {
            var label = new Label
            {
                FontSize = fontSize,
                TextColor = GetColorResource(colorKey)
            };
            // The path is resolved against the cell's binding context, that is, the item shown in
            // this row.
            label.SetBinding(Label.TextProperty, path);
            return label;
        }

        private Label CreateCaptionLabel(string textKey, double fontSize, string colorKey)
        {
            var label = new Label
            {
                FontSize = fontSize,
                TextColor = GetColorResource(colorKey)
            };
            // Casting to IMarkupExtension<BindingBase> makes ProvideValue return a BindingBase
            // that SetBinding accepts directly, so the label shows the translation for textKey.
            var translation = ((IMarkupExtension<BindingBase>)new TranslateExtension { Text = textKey }).ProvideValue(null);
            label.SetBinding(Label.TextProperty, translation);
            return label;
        }

        private Color GetColorResource(string key)
        {
            // A colour defined in the page's resources takes precedence over one with the same key
            // in the application's resources.
            if (Resources != null && Resources.TryGetValue(key, out var value))
            {
                return (Color)value;
            }
            // If neither dictionary holds the key, the indexer throws; if the stored value is not
            // a Color, the cast throws.
            return (Color)Application.Current.Resources[key];
        }
    }
}
