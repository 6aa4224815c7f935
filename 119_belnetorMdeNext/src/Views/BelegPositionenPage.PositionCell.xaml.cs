using belnetor.Mde.Next.ViewModels;

using Xamarin.CommunityToolkit.Extensions;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace belnetor.Mde.Next.Views
{
    public partial class BelegPositionenPage : ContentPage
    {
#if OTHER_VERSION // repeat of a member built in another piece of this class
        public BelegPositionenPage()
        {
            InitializeComponent();
        }
#endif

        /// <summary>
        /// Builds one list row: a colour bar on the left, then a vertical stack with the header,
        /// descriptions, the quantity and location grid, smaller footnote descriptions, and a
        /// one-unit separator. Every binding path is resolved against the row's item.
        /// </summary>
        private ViewCell CreatePositionCell()
        {
            var colorBar = new BoxView
            {
                Margin = new Thickness(0),
                WidthRequest = 10,
                VerticalOptions = LayoutOptions.Fill
            };
            colorBar.SetBinding(VisualElement.BackgroundColorProperty, "FarbeIdColor");

            var artikelnummerLabel = new Label
            {
                FontSize = 18,
                FontAttributes = FontAttributes.Bold,
                TextColor = (Color)FindResource("BlueDarkest"),
                LineBreakMode = LineBreakMode.TailTruncation,
                MinimumHeightRequest = 24,
                HorizontalOptions = LayoutOptions.StartAndExpand
            };
            artikelnummerLabel.SetBinding(Label.TextProperty, "Artikelnummer");

            // The trigger compares against the string "true", not a bool, so it fires only if the
            // bound Fullfilled value converts to that string.
            var fullfilledTrigger = new DataTrigger(typeof(Label))
            {
                Binding = new Binding("Fullfilled"),
                Value = "true"
            };
            fullfilledTrigger.Setters.Add(new Setter { Property = Label.TextColorProperty, Value = FindResource("Success") });
            artikelnummerLabel.Triggers.Add(fullfilledTrigger);

            // A false Result sets the article number back to BlueDarkest, the same colour as its
            // default. Because this trigger is added after the Fullfilled trigger, it wins when
            // both apply.
            var resultTrigger = new DataTrigger(typeof(Label))
            {
                Binding = new Binding("Result"),
                Value = "false"
            };
            resultTrigger.Setters.Add(new Setter { Property = Label.TextColorProperty, Value = FindResource("BlueDarkest") });
            artikelnummerLabel.Triggers.Add(resultTrigger);

            var headerLayout = new StackLayout { Orientation = StackOrientation.Horizontal };
            headerLayout.Children.Add(artikelnummerLabel);
            // The icons are placed after the label, which expands, so they stay at the right edge
            // and their visibility follows Fullfilled and Overfilled on their own.
            headerLayout.Children.Add(CreateStatusIcon("\uE86C", "Fullfilled", "Success"));
            headerLayout.Children.Add(CreateStatusIcon("\uE000", "Overfilled", "Warning"));

            var mengenGrid = new Grid
            {
                Margin = new Thickness(0, 0, 0, 0),
                RowSpacing = 0,
                HorizontalOptions = LayoutOptions.Start
            };
            // An Auto first column keeps quantity and unit at their natural width, and the Star
            // column gives the storage location the remaining width.
            mengenGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Auto });
            mengenGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Star });
            // Fixed row heights of 18 and 22 match the 12-point captions and the 16-point values
            // under them, so the grid height does not depend on content.
            mengenGrid.RowDefinitions.Add(new RowDefinition { Height = new GridLength(18) });
            mengenGrid.RowDefinitions.Add(new RowDefinition { Height = new GridLength(22) });

            var mengeCaptionLayout = new StackLayout { Orientation = StackOrientation.Horizontal };
            mengeCaptionLayout.Children.Add(CreateCaptionLabel("CaptionErfassteMenge"));
            mengenGrid.Children.Add(mengeCaptionLayout, 0, 0);

            var lagerplatzCaptionLayout = new StackLayout
            {
                Orientation = StackOrientation.Horizontal,
                HorizontalOptions = LayoutOptions.EndAndExpand
            };
            lagerplatzCaptionLayout.Children.Add(CreateCaptionLabel("CaptionLagerplatz"));
            mengenGrid.Children.Add(lagerplatzCaptionLayout, 1, 0);

            var mengeLayout = new StackLayout { Orientation = StackOrientation.Horizontal };
            // Quantity and unit are not truncated, so the full value is always shown.
            mengeLayout.Children.Add(CreateTextLabel("Menge", 16, FontAttributes.None, false, false));
            mengeLayout.Children.Add(CreateTextLabel("Mengeneinheit", 16, FontAttributes.None, false, false));
            mengenGrid.Children.Add(mengeLayout, 0, 1);

            var lagerplatzLayout = new StackLayout
            {
                Orientation = StackOrientation.Horizontal,
                HorizontalOptions = LayoutOptions.EndAndExpand
            };
            lagerplatzLayout.Children.Add(CreateTextLabel("Lagerplatz", 16, FontAttributes.None, false, false));
            mengenGrid.Children.Add(lagerplatzLayout, 1, 1);

            var separator = new BoxView
            {
                BackgroundColor = (Color)FindResource("BlueLight"),
                HeightRequest = 1,
                Margin = new Thickness(0)
            };

            var contentLayout = new StackLayout
            {
                Padding = new Thickness(6, 4, 16, 4),
                Spacing = 5,
                HorizontalOptions = LayoutOptions.FillAndExpand
            };
            contentLayout.Children.Add(headerLayout);
            // Bezeichnung1 is always shown, even when empty, so every row keeps its title line.
            // The descriptions that follow hide when they have no text.
            contentLayout.Children.Add(CreateTextLabel("Bezeichnung1", 16, FontAttributes.Bold, false, true));
            contentLayout.Children.Add(CreateTextLabel("AuspraegungText", 16, FontAttributes.Bold, true, true));
            contentLayout.Children.Add(CreateTextLabel("Bezeichnung3", 16, FontAttributes.None, true, true));
            contentLayout.Children.Add(CreateTextLabel("Bezeichnung4", 16, FontAttributes.None, true, true));
            contentLayout.Children.Add(mengenGrid);
            contentLayout.Children.Add(CreateTextLabel("Bezeichnung5", 12, FontAttributes.None, true, true));
            contentLayout.Children.Add(CreateTextLabel("Bezeichnung6", 12, FontAttributes.None, true, true));
            contentLayout.Children.Add(CreateTextLabel("Bezeichnung7", 12, FontAttributes.None, true, true));
            contentLayout.Children.Add(separator);

            // Zero spacing and padding let the colour bar sit flush against the content, and the
            // 10-unit bar fills the full height of the row.
            var rootLayout = new StackLayout
            {
                Orientation = StackOrientation.Horizontal,
                Padding = new Thickness(0),
                Margin = new Thickness(0),
                Spacing = 0
            };
            rootLayout.Children.Add(colorBar);
            rootLayout.Children.Add(contentLayout);

            return new ViewCell { View = rootLayout };
        }

        private Label CreateStatusIcon(string glyph, string visibilityPath, string colorKey)
        {
            var label = new Label
            {
                Text = glyph,
                FontSize = 24,
                FontFamily = "MaterialIcons",
                TextColor = (Color)FindResource(colorKey),
                FontAttributes = FontAttributes.Bold,
                LineBreakMode = LineBreakMode.TailTruncation,
                HorizontalOptions = LayoutOptions.End
            };
            label.SetBinding(VisualElement.IsVisibleProperty, visibilityPath);
            return label;
        }

        private Label CreateTextLabel(string path, double fontSize, FontAttributes fontAttributes, bool hideWhenEmpty, bool truncate)
        {
            var label = new Label
            {
                FontSize = fontSize,
                FontAttributes = fontAttributes,
                TextColor = (Color)FindResource("GrayDarker")
            };
            if (truncate)
                label.LineBreakMode = LineBreakMode.TailTruncation;
            label.SetBinding(Label.TextProperty, path);
            if (hideWhenEmpty)
                label.SetBinding(VisualElement.IsVisibleProperty, new Binding(path, converter: (IValueConverter)FindResource("IsNotNullOrEmptyConverter")));
            return label;
        }

        private Label CreateCaptionLabel(string textKey)
        {
            var label = new Label
            {
                FontSize = 12,
                TextColor = (Color)FindResource("GrayDarker")
            };
            // ProvideValue is called with a null service provider, so this relies on
            // TranslateExtension building its binding without one. The result is applied as a
            // binding so the caption follows language changes rather than being fixed at creation.
            var translation = ((IMarkupExtension<BindingBase>)new TranslateExtension { Text = textKey }).ProvideValue(null);
            label.SetBinding(Label.TextProperty, translation);
            return label;
        }

        private object FindResource(string key)
        {
            // Looks in the page's own dictionary first so a page-level entry overrides the
            // application one; the fallback indexer throws KeyNotFoundException if neither
            // dictionary has the key.
            if (Resources != null && Resources.TryGetValue(key, out var value))
                return value;
            return Application.Current.Resources[key];
        }
    }
}
