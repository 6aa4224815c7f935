using Xamarin.Forms;

namespace belnetor.Mde.Next.Views
{
    public partial class PpsZeiterfassungBatchListPage
    {
        private sealed partial class ItemTemplateLoader
        {
            internal object LoadDataTemplate()
            {
                var arbeitsgangLabel = new Label
                {
                    HeightRequest = 24d,
                    MinimumHeightRequest = 24d,
                    FontSize = 18d,
                    FontAttributes = FontAttributes.Bold,
                    HorizontalOptions = LayoutOptions.StartAndExpand
                };
                Grid.SetColumn(arbeitsgangLabel, 0);
                arbeitsgangLabel.SetBinding(Label.TextProperty, "Arbeitsgang");
                arbeitsgangLabel.SetDynamicResource(Label.TextColorProperty, "BlueDarkest");

                var matchcodeLabel = new Label
                {
                    HeightRequest = 24d,
                    FontSize = 16d,
                    FontAttributes = FontAttributes.Bold,
                    LineBreakMode = LineBreakMode.TailTruncation
                };
                matchcodeLabel.SetBinding(Label.TextProperty, "Matchcode");
                matchcodeLabel.SetDynamicResource(Label.TextColorProperty, "GrayDarker");

                var durationIconLabel = new Label
                {
                    Text = "\uE425",
                    FontFamily = "MaterialIcons",
                    FontSize = 14d,
                    HeightRequest = 20d,
                    VerticalOptions = LayoutOptions.Center
                };
                durationIconLabel.SetDynamicResource(Label.TextColorProperty, "GrayDarker");

                var durationLabel = new Label
                {
                    FontSize = 14d,
                    HeightRequest = 20d,
                    VerticalOptions = LayoutOptions.Center
                };
                durationLabel.SetBinding(Label.TextProperty, "CurrentRunningDuration");
                durationLabel.SetDynamicResource(Label.TextColorProperty, "GrayDarker");

                var durationLayout = new StackLayout
                {
                    Orientation = StackOrientation.Horizontal
                };
                durationLayout.Children.Add(durationIconLabel);
                durationLayout.Children.Add(durationLabel);

                var itemTapGesture = new TapGestureRecognizer();
                itemTapGesture.SetBinding(TapGestureRecognizer.CommandProperty, "ItemTappedCommand");

                var detailsLayout = new StackLayout();
                Grid.SetColumn(detailsLayout, 0);
                detailsLayout.GestureRecognizers.Add(itemTapGesture);
                detailsLayout.Children.Add(arbeitsgangLabel);
                detailsLayout.Children.Add(matchcodeLabel);
                detailsLayout.Children.Add(durationLayout);

                var fasSelectedTapGesture = new TapGestureRecognizer();
                fasSelectedTapGesture.SetBinding(TapGestureRecognizer.CommandProperty, "FasSelectedShowCommand");

                var fasSelectedLabel = new Label
                {
                    Text = "\uE88F",
                    FontFamily = "MaterialIcons",
                    FontSize = 24d,
                    HorizontalOptions = LayoutOptions.Start,
                    VerticalOptions = LayoutOptions.Start
                };
                Grid.SetColumn(fasSelectedLabel, 1);
                fasSelectedLabel.SetDynamicResource(Label.TextColorProperty, "Interactive");
                fasSelectedLabel.SetBinding(VisualElement.IsVisibleProperty, "FasSelectedVisible");
                fasSelectedLabel.GestureRecognizers.Add(fasSelectedTapGesture);

                var grid = new Grid();
                grid.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(1, GridUnitType.Star) });
                grid.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(24) });
                grid.Children.Add(detailsLayout);
                grid.Children.Add(fasSelectedLabel);

                var separator = new BoxView
                {
                    HeightRequest = 1d
                };
                separator.SetDynamicResource(VisualElement.BackgroundColorProperty, "BlueLight");

                var rootLayout = new StackLayout
                {
                    Spacing = 4d,
                    Padding = new Thickness(16d, 4d)
                };
                Grid.SetColumn(rootLayout, 0);
                rootLayout.Children.Add(grid);
                rootLayout.Children.Add(separator);

                var cell = new ViewCell
                {
                    View = rootLayout
                };
                return cell;
            }
        }
    }
}
