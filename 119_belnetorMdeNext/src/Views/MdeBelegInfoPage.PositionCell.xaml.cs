/*
 * Builds, in code, the list cell that shows one document position: a colored bar on the left, then
 * a column with the article number, the description, optional variant text, a charge/serial row
 * whose height comes from the item, the captioned quantity and storage location, and a thin
 * separator. Every data binding is created without a source, so its values come from whatever
 * binding context the cell gets for its row. Colors and the converter are fetched through
 * GetResource, which looks in the page's resources first and then in the application's, so those
 * keys must exist in one of the two before the cell is built.
 */
using Xamarin.CommunityToolkit.Extensions;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;
using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.ViewModels;

namespace belnetor.Mde.Next.Views
{
    public partial class MdeBelegInfoPage : ContentPage
    {
        /// <summary>
        /// Returns a new cell with its own view tree on each call, so it can serve as a template
        /// factory; cells share no state.
        /// </summary>
        private ViewCell CreateBelegPositionCell()
        {
            var cell = new ViewCell();

            var root = new StackLayout
            {
                Orientation = StackOrientation.Horizontal,
                Padding = new Thickness(0),
                Margin = new Thickness(0),
                Spacing = 0
            };

            // Fixed strip, 10 units wide and stretched to the row's full height; its color comes
            // from the item's FarbeIdColor value.
            var colorBar = new BoxView
            {
                Margin = new Thickness(0),
                WidthRequest = 10,
                VerticalOptions = LayoutOptions.Fill
            };
            colorBar.SetBinding(VisualElement.BackgroundColorProperty, new Binding("FarbeIdColor"));
            root.Children.Add(colorBar);

            // FillAndExpand lets the text column take all the width left after the color bar; the
            // right padding of 16 keeps text away from the edge.
            var content = new StackLayout
            {
                Padding = new Thickness(6, 4, 16, 4),
                Spacing = 5,
                HorizontalOptions = LayoutOptions.FillAndExpand
            };

            var headerLayout = new StackLayout { Orientation = StackOrientation.Horizontal };
            var artikelnummerLabel = new Label
            {
                FontSize = 18,
                FontAttributes = FontAttributes.Bold,
                TextColor = GetResource<Color>("BlueDarkest"),
                LineBreakMode = LineBreakMode.TailTruncation,
                MinimumHeightRequest = 24,
                HorizontalOptions = LayoutOptions.StartAndExpand
            };
            artikelnummerLabel.SetBinding(Label.TextProperty, new Binding("Artikelnummer"));
            headerLayout.Children.Add(artikelnummerLabel);
            content.Children.Add(headerLayout);

            var bezeichnungLabel = new Label
            {
                FontSize = 16,
                TextColor = GetResource<Color>("GrayDarker"),
                LineBreakMode = LineBreakMode.TailTruncation
            };
            bezeichnungLabel.SetBinding(Label.TextProperty, new Binding("Bezeichnung1"));
            content.Children.Add(bezeichnungLabel);

            var auspraegungLabel = new Label
            {
                FontSize = 16,
                TextColor = GetResource<Color>("GrayDarker"),
                LineBreakMode = LineBreakMode.TailTruncation
            };
            auspraegungLabel.SetBinding(Label.TextProperty, new Binding("AuspraegungText"));
            // Hides the label when the variant text is null or empty, so the cell reserves no
            // blank line for it; the converter key must resolve or GetResource fails.
            auspraegungLabel.SetBinding(VisualElement.IsVisibleProperty,
                new Binding("AuspraegungText", converter: GetResource<IValueConverter>("IsNotNullOrEmptyConverter")));
            content.Children.Add(auspraegungLabel);

            // Three rows: row 0 holds charge/serial across both columns, row 1 the two captions,
            // row 2 the quantity and location values under their captions. Column 0 sizes to its
            // content and column 1 takes the rest.
            var detailGrid = new Grid
            {
                Margin = new Thickness(0, 0, 0, 0),
                RowSpacing = 0,
                HorizontalOptions = LayoutOptions.Start
            };
            detailGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Auto });
            detailGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Star });
            var chargeRow = new RowDefinition();
            // The row height comes from the item, so the view model decides how tall this row is,
            // including collapsing it, without any change to the grid.
            chargeRow.SetBinding(RowDefinition.HeightProperty, new Binding("ChargeSerienNrShowHeight"));
            detailGrid.RowDefinitions.Add(chargeRow);
            detailGrid.RowDefinitions.Add(new RowDefinition { Height = new GridLength(18) });
            detailGrid.RowDefinitions.Add(new RowDefinition { Height = new GridLength(22) });

            var chargeLayout = new StackLayout { Orientation = StackOrientation.Horizontal };
            Grid.SetRow(chargeLayout, 0);
            Grid.SetColumn(chargeLayout, 0);
            // Spans both columns so long charge or serial text gets the full width before it is
            // truncated.
            Grid.SetColumnSpan(chargeLayout, 2);
            var chargeLabel = new Label
            {
                FontSize = 16,
                TextColor = GetResource<Color>("GrayDarker"),
                LineBreakMode = LineBreakMode.TailTruncation
            };
            chargeLabel.SetBinding(Label.TextProperty, new Binding("ChargeSerienNrShow"));
            chargeLayout.Children.Add(chargeLabel);
            detailGrid.Children.Add(chargeLayout);

            var mengeCaptionLayout = new StackLayout { Orientation = StackOrientation.Horizontal };
            Grid.SetRow(mengeCaptionLayout, 1);
            Grid.SetColumn(mengeCaptionLayout, 0);
            var mengeCaptionLabel = new Label
            {
                FontSize = 12,
                TextColor = GetResource<Color>("GrayDarker")
            };
            // The caption is keyed to a translation entry rather than to item data; the
            // extension's ProvideValue is called here with a null service provider.
            mengeCaptionLabel.SetBinding(Label.TextProperty,
                new TranslateExtension { Text = "CaptionErfassteMenge" }.ProvideValue(null));
            mengeCaptionLayout.Children.Add(mengeCaptionLabel);
            detailGrid.Children.Add(mengeCaptionLayout);

            // EndAndExpand inside the star column pushes the location caption to the right edge,
            // in line with the location value in row 2, which uses the same options.
            var lagerplatzCaptionLayout = new StackLayout
            {
                Orientation = StackOrientation.Horizontal,
                HorizontalOptions = LayoutOptions.EndAndExpand
            };
            Grid.SetRow(lagerplatzCaptionLayout, 1);
            Grid.SetColumn(lagerplatzCaptionLayout, 1);
            var lagerplatzCaptionLabel = new Label
            {
                FontSize = 12,
                TextColor = GetResource<Color>("GrayDarker")
            };
            lagerplatzCaptionLabel.SetBinding(Label.TextProperty,
                new TranslateExtension { Text = "CaptionLagerplatz" }.ProvideValue(null));
            lagerplatzCaptionLayout.Children.Add(lagerplatzCaptionLabel);
            detailGrid.Children.Add(lagerplatzCaptionLayout);

            var mengeLayout = new StackLayout { Orientation = StackOrientation.Horizontal };
            Grid.SetRow(mengeLayout, 2);
            Grid.SetColumn(mengeLayout, 0);
            var mengeLabel = new Label
            {
                FontSize = 16,
                TextColor = GetResource<Color>("GrayDarker")
            };
            mengeLabel.SetBinding(Label.TextProperty, new Binding("MengeBezeichnung"));
            mengeLayout.Children.Add(mengeLabel);
            detailGrid.Children.Add(mengeLayout);

            var lagerplatzLayout = new StackLayout
            {
                Orientation = StackOrientation.Horizontal,
                HorizontalOptions = LayoutOptions.EndAndExpand
            };
            Grid.SetRow(lagerplatzLayout, 2);
            Grid.SetColumn(lagerplatzLayout, 1);
            var lagerplatzLabel = new Label
            {
                FontSize = 16,
                TextColor = GetResource<Color>("GrayDarker")
            };
            lagerplatzLabel.SetBinding(Label.TextProperty, new Binding("Lagerplatz"));
            lagerplatzLayout.Children.Add(lagerplatzLabel);
            detailGrid.Children.Add(lagerplatzLayout);

            content.Children.Add(detailGrid);

            // One-unit BlueLight line closes each cell; because it sits in the text column, it
            // starts to the right of the color bar.
            var separator = new BoxView
            {
                BackgroundColor = GetResource<Color>("BlueLight"),
                HeightRequest = 1,
                Margin = new Thickness(0)
            };
            content.Children.Add(separator);

            root.Children.Add(content);
            cell.View = root;
            return cell;
        }

        /// <summary>
        /// Looks up the key in the page's own resources first and falls back to the application's.
        /// The value is cast directly to T, so a value of another type throws InvalidCastException,
        /// and a key found in neither dictionary fails in the application dictionary's indexer.
        /// </summary>
        private T GetResource<T>(string key)
        {
            if (Resources != null && Resources.TryGetValue(key, out var value))
                return (T)value;
            return (T)Application.Current.Resources[key];
        }
    }
}
