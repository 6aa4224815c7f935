/*
 * Builds the application shell. The constructor picks the first page from whether Startup.UserInfo
 * is set. On iOS only, it also registers a code-built cell template under the resource key
 * CellLoadData. When the app starts, OnStart prepares the database file and then hands
 * SyncHandler.SyncLogic to a TimerHelper, which runs it on an interval read from configuration.
 * Startup is the shared state that both the constructor and OnStart read.
 */
using System;
using belnetor.Extensions.DataSync;
using belnetor.Extensions.DataSync.Logic;
using belnetor.Extensions.Http;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.DependencyInjection;
using Xamarin.Forms;

namespace belnetor.Mde.Next
{
    public partial class App : Application
    {
        public App()
        {
            // Loads the XAML resources first; the template factory below later reads colour keys
            // from Application.Current.Resources.
            InitializeComponent();

            // With no stored user info the app opens the setup page, otherwise it goes straight to
            // loading data; the cast to Page gives both branches of the conditional one type.
            MainPage = Startup.UserInfo == null
                ? (Page)new Views.SetupPage()
                : new Views.LoadData();

            if (Device.RuntimePlatform == Device.iOS)
            {
                // The factory runs each time a cell is created, so the colour lookups and the
                // casts to Color happen then, not here; a missing key fails at cell creation
                // rather than at startup.
                Resources["CellLoadData"] = new DataTemplate(() =>
                {
                    // Two equal star columns and fixed rows of 24 and 22 units; the top row holds
                    // the BelId and the quantity, the bottom row the article text.
                    var grid = new Grid
                    {
                        ColumnDefinitions =
                        {
                            new ColumnDefinition { Width = new GridLength(1, GridUnitType.Star) },
                            new ColumnDefinition {Width = new GridLength(1, GridUnitType.Star)},
                        },
                        RowDefinitions =
                        {
                            new RowDefinition {Height = new GridLength(24, GridUnitType.Absolute)},
                            new RowDefinition {Height = new GridLength(22, GridUnitType.Absolute)},
                        },
                        Padding = new Thickness(12,8,20,12),
                        Margin = new Thickness(0),
                        HorizontalOptions = LayoutOptions.FillAndExpand,
                        RowSpacing = 2
                    };
                    var belIdLabel = new Label
                    {
                        Text = "",
                        FontSize = 18, FontAttributes = FontAttributes.Bold, 
                        LineBreakMode = LineBreakMode.NoWrap,
                        TextColor = 
                            (Color)Application.Current.Resources["BlueDarkest"]
                        ,
                        HorizontalOptions = LayoutOptions.FillAndExpand
                    };
                    grid.Children.Add(belIdLabel, 0, 0);
                    var fertigMengeLabel = new Label
                    {
                        FontSize = 16, 
                        TextColor = (Color)Application.Current.Resources["GrayDarker"],
                        LineBreakMode = LineBreakMode.NoWrap,
                        HorizontalOptions = LayoutOptions.FillAndExpand,
                        HorizontalTextAlignment = TextAlignment.End
                    };
                    grid.Children.Add(fertigMengeLabel, 1, 0);
                    // Bindings are set by property name on the cell's binding context, so each
                    // list item must expose BelId, FertigungsMengeShow and
                    // ArtikelnummerMatchcodeShow.
                    belIdLabel.SetBinding(Label.TextProperty, "BelId");
                    fertigMengeLabel.SetBinding(Label.TextProperty, "FertigungsMengeShow");
                    var artikelMatchCodeLabel = new Label
                    {
                        FontSize = 16, 
                        TextColor = (Color)Application.Current.Resources["GrayDarker"],
                        LineBreakMode = LineBreakMode.WordWrap,
                        HorizontalOptions = LayoutOptions.FillAndExpand
                    };
                    grid.Children.Add(artikelMatchCodeLabel, 0, 1);
                    // Spans both columns so the word-wrapped article text can use the full width
                    // under the two top labels.
                    Grid.SetColumnSpan(artikelMatchCodeLabel, 2);
                    artikelMatchCodeLabel.SetBinding(Label.TextProperty, "ArtikelnummerMatchcodeShow");

                    var stack = new StackLayout() { Padding = new Thickness(0), Margin = new Thickness(0), Orientation = StackOrientation.Horizontal, HorizontalOptions = LayoutOptions.FillAndExpand };
                    stack.Children.Add(grid);

                    // A one-unit line drawn below each cell as a row divider.
                    var separator = new BoxView { BackgroundColor = (Color)Application.Current.Resources["BlueLight"], HeightRequest = 1 };
                    var stackView = new StackLayout { Spacing = 0 };
                    stackView.Children.Add(stack);
                    stackView.Children.Add(separator);
                    var viewCell = new ViewCell { View = stackView };
                    return viewCell;
                });
            }
        }

        protected override async void OnStart()
        {
            // Handle when your app starts
            Startup.InitDbFile();

            // The interval is the configured SyncSec value in seconds, with 300 as the second
            // argument, turned into milliseconds: 300 gives 300000.
            await new TimerHelper().StartTimerAsync(
                new SyncHandler().SyncLogic,
                Startup.GetConfigValue(Startup.SyncSec, 300) * 1000);

        }

        protected override void OnSleep()
        {
            // Handle when your app sleeps
        }

        protected override void OnResume()
        {
            // Handle when your app resumes
        }
    }
}
