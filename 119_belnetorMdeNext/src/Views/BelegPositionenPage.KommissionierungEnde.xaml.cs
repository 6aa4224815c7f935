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
            InitializeComponent ();
        }
#endif

        private DataTemplate CreateKommissionierungEndeTemplate()
        {
            // The factory runs once per cell the list creates, so every cell gets its own label,
            // grid and separator instances and none are shared between rows.
            return new DataTemplate(() =>
            {
                var titleLabel = new Label
                {
                    FontSize = 18,
                    FontAttributes = FontAttributes.Bold,
                    TextColor = GetResourceColor("BlueDarkest"),
                    LineBreakMode = LineBreakMode.TailTruncation,
                    MinimumHeightRequest = 24,
                    HorizontalOptions = LayoutOptions.StartAndExpand
                };
                titleLabel.SetBinding(Label.TextProperty, Translate("KommissionierungEnde"));

                // The caption row is fixed at 18 and the value row at 22 to fit the 12 and 16
                // point fonts. The first column sizes to the handling unit number and the load
                // carrier takes the remaining width.
                var grid = new Grid
                {
                    Margin = new Thickness(0, 0, 0, 0),
                    RowSpacing = 0,
                    HorizontalOptions = LayoutOptions.Start,
                    ColumnDefinitions =
                    {
                        new ColumnDefinition { Width = GridLength.Auto },
                        new ColumnDefinition { Width = GridLength.Star }
                    },
                    RowDefinitions =
                    {
                        new RowDefinition { Height = 18 },
                        new RowDefinition { Height = 22 }
                    }
                };

                var veNummerCaptionLabel = new Label
                {
                    FontSize = 12,
                    TextColor = GetResourceColor("GrayDarker")
                };
                Grid.SetRow(veNummerCaptionLabel, 0);
                Grid.SetColumn(veNummerCaptionLabel, 0);
                veNummerCaptionLabel.SetBinding(Label.TextProperty, Translate("CaptionVENummer"));
                var veNummerCaptionLayout = new StackLayout
                {
                    Orientation = StackOrientation.Horizontal
                };
                Grid.SetRow(veNummerCaptionLayout, 0);
                Grid.SetColumn(veNummerCaptionLayout, 0);
                veNummerCaptionLayout.Children.Add(veNummerCaptionLabel);
                grid.Children.Add(veNummerCaptionLayout);

                var ladungstraegerCaptionLabel = new Label
                {
                    FontSize = 12,
                    TextColor = GetResourceColor("GrayDarker")
                };
                ladungstraegerCaptionLabel.SetBinding(Label.TextProperty, Translate("Ladungstraeger"));
                // EndAndExpand pushes the load carrier caption to the right edge of its star
                // column, lining it up with the value below.
                var ladungstraegerCaptionLayout = new StackLayout
                {
                    Orientation = StackOrientation.Horizontal,
                    HorizontalOptions = LayoutOptions.EndAndExpand
                };
                Grid.SetRow(ladungstraegerCaptionLayout, 0);
                Grid.SetColumn(ladungstraegerCaptionLayout, 1);
                ladungstraegerCaptionLayout.Children.Add(ladungstraegerCaptionLabel);
                grid.Children.Add(ladungstraegerCaptionLayout);

                var veNummerLabel = new Label
                {
                    FontSize = 16,
                    TextColor = GetResourceColor("GrayDarker")
                };
                // Resolved against the cell's BindingContext, so each list item needs a VENummer
                // property; Ladungstraeger below works the same way.
                veNummerLabel.SetBinding(Label.TextProperty, new Binding("VENummer"));
                var veNummerLayout = new StackLayout
                {
                    Orientation = StackOrientation.Horizontal
                };
                Grid.SetRow(veNummerLayout, 1);
                Grid.SetColumn(veNummerLayout, 0);
                veNummerLayout.Children.Add(veNummerLabel);
                grid.Children.Add(veNummerLayout);

                var ladungstraegerLabel = new Label
                {
                    FontSize = 16,
                    TextColor = GetResourceColor("GrayDarker")
                };
                ladungstraegerLabel.SetBinding(Label.TextProperty, new Binding("Ladungstraeger"));
                var ladungstraegerLayout = new StackLayout
                {
                    Orientation = StackOrientation.Horizontal,
                    HorizontalOptions = LayoutOptions.EndAndExpand
                };
                Grid.SetRow(ladungstraegerLayout, 1);
                Grid.SetColumn(ladungstraegerLayout, 1);
                ladungstraegerLayout.Children.Add(ladungstraegerLabel);
                grid.Children.Add(ladungstraegerLayout);

                var separator = new BoxView
                {
                    BackgroundColor = GetResourceColor("BlueLight"),
                    HeightRequest = 1
                };

                // Padding is 16 left and right and 4 top and bottom.
                var layout = new StackLayout
                {
                    Padding = new Thickness(16, 4),
                    Spacing = 5
                };
                layout.Children.Add(titleLabel);
                layout.Children.Add(grid);
                // Added last so the line closes each entry below its grid.
                layout.Children.Add(separator);

                // A ViewCell wrapper is needed because ListView item templates must produce cells,
                // not bare views.
                return new ViewCell { View = layout };
            });
        }

        private static BindingBase Translate(string key)
        {
            IMarkupExtension<BindingBase> extension = new TranslateExtension { Text = key };
            // Casting to the typed interface selects the ProvideValue overload that returns a
            // BindingBase rather than an object, so the result can go straight into SetBinding.
            return extension.ProvideValue(null);
        }

#if OTHER_VERSION // repeat of a member built in another piece of this class
        private Color GetResourceColor(string key)
        {
            // Page resources are checked first so a page-level colour overrides the application
            // one. If neither has the key, the application dictionary indexer throws
            // KeyNotFoundException. A value that is not a Color fails the cast.
            if (Resources != null && Resources.TryGetValue(key, out var value))
                return (Color)value;
            return (Color)Application.Current.Resources[key];
        }
#endif
    }
}
