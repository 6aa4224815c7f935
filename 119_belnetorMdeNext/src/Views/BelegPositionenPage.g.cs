namespace belnetor.Mde.Next.Views {
    using global::Xamarin.CommunityToolkit.Extensions;
    using global::Xamarin.Forms;
    using global::Xamarin.Forms.Xaml;

    public partial class BelegPositionenPage : global::Xamarin.Forms.ContentPage {

        private ViewCell CreateVerbundCell() {
            var verbundLabel = new Label {
                FontSize = 18D,
                FontAttributes = FontAttributes.Bold,
                TextColor = ProvideResourceColor("BlueDarkest"),
                LineBreakMode = LineBreakMode.TailTruncation,
                MinimumHeightRequest = 24D,
                HorizontalOptions = LayoutOptions.StartAndExpand
            };
            verbundLabel.SetBinding(Label.TextProperty, ProvideTranslation("CaptionVerbund"));

            var grid = new Grid {
                Margin = new Thickness(0D, 0D, 0D, 0D),
                RowSpacing = 0D,
                HorizontalOptions = LayoutOptions.Start
            };
            grid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Auto });
            grid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Star });
            grid.RowDefinitions.Add(new RowDefinition { Height = new GridLength(18D) });
            grid.RowDefinitions.Add(new RowDefinition { Height = new GridLength(22D) });

            var veNummerCaptionLabel = new Label {
                FontSize = 12D,
                TextColor = ProvideResourceColor("GrayDarker")
            };
            Grid.SetRow(veNummerCaptionLabel, 0);
            Grid.SetColumn(veNummerCaptionLabel, 0);
            veNummerCaptionLabel.SetBinding(Label.TextProperty, ProvideTranslation("CaptionVENummer"));
            var veNummerCaptionStack = new StackLayout {
                Orientation = StackOrientation.Horizontal,
                HorizontalOptions = LayoutOptions.StartAndExpand
            };
            veNummerCaptionStack.Children.Add(veNummerCaptionLabel);
            grid.Children.Add(veNummerCaptionStack, 0, 0);

            var lagerplatzCaptionLabel = new Label {
                FontSize = 12D,
                TextColor = ProvideResourceColor("GrayDarker")
            };
            lagerplatzCaptionLabel.SetBinding(Label.TextProperty, ProvideTranslation("CaptionLagerplatz"));
            var lagerplatzCaptionStack = new StackLayout {
                Orientation = StackOrientation.Horizontal,
                HorizontalOptions = LayoutOptions.EndAndExpand
            };
            lagerplatzCaptionStack.Children.Add(lagerplatzCaptionLabel);
            grid.Children.Add(lagerplatzCaptionStack, 1, 0);

            var veNummerLabel = new Label {
                FontSize = 16D,
                TextColor = ProvideResourceColor("GrayDarker")
            };
            veNummerLabel.SetBinding(Label.TextProperty, new Binding("VENummer"));
            var veNummerStack = new StackLayout {
                Orientation = StackOrientation.Horizontal,
                HorizontalOptions = LayoutOptions.StartAndExpand
            };
            veNummerStack.Children.Add(veNummerLabel);
            grid.Children.Add(veNummerStack, 0, 1);

            var lagerplatzLabel = new Label {
                FontSize = 16D,
                TextColor = ProvideResourceColor("GrayDarker")
            };
            lagerplatzLabel.SetBinding(Label.TextProperty, new Binding("Lagerplatz"));
            var lagerplatzStack = new StackLayout {
                Orientation = StackOrientation.Horizontal,
                HorizontalOptions = LayoutOptions.EndAndExpand
            };
            lagerplatzStack.Children.Add(lagerplatzLabel);
            grid.Children.Add(lagerplatzStack, 1, 1);

            var separator = new BoxView {
                BackgroundColor = ProvideResourceColor("BlueLight"),
                HeightRequest = 1D
            };

            var cellLayout = new StackLayout {
                Padding = new Thickness(16D, 4D),
                Spacing = 5D
            };
            cellLayout.Children.Add(verbundLabel);
            cellLayout.Children.Add(grid);
            cellLayout.Children.Add(separator);

            return new ViewCell { View = cellLayout };
        }

        private static BindingBase ProvideTranslation(string key) {
            var translateExtension = new TranslateExtension { Text = key };
            return ((IMarkupExtension<BindingBase>)translateExtension).ProvideValue(null);
        }

        private Color ProvideResourceColor(string key) {
            if (Resources != null && Resources.TryGetValue(key, out var value))
                return (Color)value;
            return (Color)Application.Current.Resources[key];
        }
    }
}
