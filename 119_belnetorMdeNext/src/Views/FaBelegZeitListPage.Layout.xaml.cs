using Xamarin.Forms;
using Xamarin.Forms.Xaml;
using belnetor.Mde.Next.ViewModels;
using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.Views;
using belnetor.Mde.Next.Controls;
using belnetor.Mde.Next.Tools;
using Xamarin.CommunityToolkit.Extensions;

namespace belnetor.Mde.Next.Views
{
    public partial class FaBelegZeitListPage : ContentPage
    {
        /// <summary>
        /// Kept as a field so the employee-switch icon stays reachable after the title view is
        /// built; its tap runs the view model's SwitchMitarbeiterCommand.
        /// </summary>
        private Label changeMitarbeiter;
        private IconedEntry FilterEntry;
        private ListView ListFaBelegZeit;

#if OTHER_VERSION // repeat of a member built in another piece of this class
        public FaBelegZeitListPage()
        {
            InitializeComponent();
        }
#endif

        /// <summary>
        /// Builds the whole page in code, so the template resources must be registered before the
        /// list reads its ItemTemplate from them.
        /// </summary>
        private void InitializeComponent()
        {
            PpsZeiterfassungListViewModel model = new PpsZeiterfassungListViewModel();

            ResourceDictionary resources = new ResourceDictionary();

            resources.Add("BelegFaZeitStarted", new DataTemplate(() =>
            {
                ContentTemplateStarted notStarted = new ContentTemplateStarted();
                return notStarted;
            }));

            resources.Add("BelegFaZeitPaused", new DataTemplate(() =>
            {
                ContentTemplatePaused notStarted = new ContentTemplatePaused();
                return notStarted;
            }));

            resources.Add("BelegFaZeitNotStarted", new DataTemplate(() =>
            {
                ContentTemplateNotStarted notStarted = new ContentTemplateNotStarted();
                return notStarted;
            }));

            resources.Add("belegFaZeitDataTemplateSelector", new BelegFaZeitDataTemplateSelector()
            {
                NotStartedTemlate = (DataTemplate)resources["BelegFaZeitNotStarted"],
                StartedTemplate = (DataTemplate)resources["BelegFaZeitStarted"],
                PausedTemplate = (DataTemplate)resources["BelegFaZeitPaused"]
            });

            this.Resources = resources;

            this.BindingContext = model;

            Label selectFaBelegLabel = new Label
            {
                TextColor = Color.White,
                FontSize = (double)new FontSizeConverter().ConvertFromInvariantString("16"),
                Padding = new Thickness(0),
                Margin = new Thickness(0)
            };
            selectFaBelegLabel.SetBinding(Label.TextProperty, new TranslateExtension { Text = "CaptionSelectFaBeleg" }.ProvideValue(null));
            Grid.SetRow(selectFaBelegLabel, 0);
            Grid.SetColumn(selectFaBelegLabel, 0);

            Label mitarbeiterLabel = new Label
            {
                TextColor = Color.White,
                FontSize = (double)new FontSizeConverter().ConvertFromInvariantString("12"),
                Padding = new Thickness(0),
                Margin = new Thickness(0)
            };
            mitarbeiterLabel.SetBinding(Label.TextProperty, "Mitarbeiter");
            Grid.SetRow(mitarbeiterLabel, 1);
            Grid.SetColumn(mitarbeiterLabel, 0);

            changeMitarbeiter = new Label
            {
                Text = "\uE9ED",
                TextColor = Color.White,
                FontSize = (double)new FontSizeConverter().ConvertFromInvariantString("24"),
                FontFamily = "MaterialIcons",
                VerticalOptions = LayoutOptions.Center,
                Padding = new Thickness(0),
                HorizontalOptions = LayoutOptions.Center
            };
            TapGestureRecognizer switchMitarbeiterTap = new TapGestureRecognizer();
            switchMitarbeiterTap.SetBinding(TapGestureRecognizer.CommandProperty, "SwitchMitarbeiterCommand");
            changeMitarbeiter.GestureRecognizers.Add(switchMitarbeiterTap);
            Grid.SetRow(changeMitarbeiter, 0);
            Grid.SetColumn(changeMitarbeiter, 1);
            Grid.SetRowSpan(changeMitarbeiter, 2);

            NavigationPage.SetTitleView(this, new StackLayout
            {
                Padding = new Thickness(0, 5),
                Children =
                {
                    new Grid
                    {
                        RowSpacing = 0,
                        RowDefinitions =
                        {
                            new RowDefinition{ Height = (GridLength)new GridLengthTypeConverter().ConvertFromInvariantString("25") },
                            new RowDefinition{ Height = (GridLength)new GridLengthTypeConverter().ConvertFromInvariantString("18") }
                        },
                        ColumnDefinitions =
                        {
                            new ColumnDefinition(),
                            new ColumnDefinition{ Width = (GridLength)new GridLengthTypeConverter().ConvertFromInvariantString("50")}
                        },
                        Children =
                        {
                            selectFaBelegLabel,
                            mitarbeiterLabel,
                            changeMitarbeiter
                        }
                    }
                }
            });

            Label notStartedLabel = new Label
            {
                TextTransform = TextTransform.Uppercase,
                FontSize = (double)new FontSizeConverter().ConvertFromInvariantString("14"),
                FontAttributes = (FontAttributes)new FontAttributesConverter().ConvertFromInvariantString("Bold"),
                TextColor = (Color)Application.Current.Resources["BlueDarkest"],
                HorizontalTextAlignment = (TextAlignment)new TextAlignmentConverter().ConvertFromInvariantString("Center"),
                HorizontalOptions = LayoutOptions.FillAndExpand,
                VerticalOptions = LayoutOptions.CenterAndExpand
            };
            notStartedLabel.SetBinding(Label.TextProperty, new TranslateExtension { Text = "CaptionFAUnbearbeitet" }.ProvideValue(null));
            TapGestureRecognizer notStartedTap = new TapGestureRecognizer { CommandParameter = ZeitRmMode.Start };
            notStartedTap.SetBinding(TapGestureRecognizer.CommandProperty, "SetModeCommand");
            notStartedLabel.GestureRecognizers.Add(notStartedTap);
            Grid.SetRow(notStartedLabel, 0);
            Grid.SetColumn(notStartedLabel, 0);

            BoxView notStartedMarker = new BoxView
            {
                BackgroundColor = (Color)Application.Current.Resources["BlueDarkest"],
                HeightRequest = 3,
                HorizontalOptions = LayoutOptions.FillAndExpand
            };
            notStartedMarker.SetBinding(VisualElement.IsVisibleProperty, "ShowNotStarted");
            Grid.SetRow(notStartedMarker, 1);
            Grid.SetColumn(notStartedMarker, 0);

            Label startedLabel = new Label
            {
                TextTransform = TextTransform.Uppercase,
                FontSize = (double)new FontSizeConverter().ConvertFromInvariantString("14"),
                FontAttributes = (FontAttributes)new FontAttributesConverter().ConvertFromInvariantString("Bold"),
                TextColor = (Color)Application.Current.Resources["BlueDarkest"],
                HorizontalTextAlignment = (TextAlignment)new TextAlignmentConverter().ConvertFromInvariantString("Center"),
                HorizontalOptions = LayoutOptions.FillAndExpand,
                VerticalOptions = LayoutOptions.CenterAndExpand
            };
            startedLabel.SetBinding(Label.TextProperty, new TranslateExtension { Text = "CaptionFAGestartet" }.ProvideValue(null));
            TapGestureRecognizer startedTap = new TapGestureRecognizer { CommandParameter = ZeitRmMode.PauseOrEnd };
            startedTap.SetBinding(TapGestureRecognizer.CommandProperty, "SetModeCommand");
            startedLabel.GestureRecognizers.Add(startedTap);
            Grid.SetRow(startedLabel, 0);
            Grid.SetColumn(startedLabel, 1);

            BoxView startedMarker = new BoxView
            {
                BackgroundColor = (Color)Application.Current.Resources["BlueDarkest"],
                HeightRequest = 3,
                HorizontalOptions = LayoutOptions.FillAndExpand
            };
            startedMarker.SetBinding(VisualElement.IsVisibleProperty, "ShowStarted");
            Grid.SetRow(startedMarker, 1);
            Grid.SetColumn(startedMarker, 1);

            StackLayout listHeader = new StackLayout
            {
                Spacing = 0,
                Padding = new Thickness(0),
                Margin = new Thickness(0),
                Children =
                {
                    new Grid
                    {
                        Margin = new Thickness(0,0,0,0),
                        RowSpacing = 0,
                        HorizontalOptions = LayoutOptions.Start,
                        BackgroundColor = (Color)Application.Current.Resources["BlueLight"],
                        RowDefinitions =
                        {
                            new RowDefinition{Height = (GridLength)new GridLengthTypeConverter().ConvertFromInvariantString("45")},
                            new RowDefinition{Height = (GridLength)new GridLengthTypeConverter().ConvertFromInvariantString("3")}
                        },
                        ColumnDefinitions =
                        {
                            new ColumnDefinition(),
                            new ColumnDefinition(),
                        },
                        Children =
                        {
                            notStartedLabel,
                            notStartedMarker,
                            startedLabel,
                            startedMarker
                        }
                    }
                }
            };
            listHeader.SetBinding(VisualElement.IsVisibleProperty, "ListHeaderVisible");

            FilterEntry = new IconedEntry
            {
                LeftIconCode = "\uF206",
                HasFrame = true,
                MainFrameBorderColor = (Color)Application.Current.Resources["Blue"],
                ActiveBorderColor = (Color)Application.Current.Resources["BlueDarkest"],
                FrameBackgroundColor = (Color)Application.Current.Resources["BlueLighter"]
            };
            FilterEntry.SetBinding(IconedEntry.TitleProperty, new TranslateExtension { Text = "CaptionFertigungsauftrag" }.ProvideValue(null));
            FilterEntry.SetBinding(IconedEntry.TextProperty, "FaBelegeFilter");
            FilterEntry.SetBinding(IconedEntry.TextChangedCommandProperty, "FilterCommand");
            FilterEntry.SetBinding(IconedEntry.SubmitCommandProperty, "SubmitFaInputCommand");

            ListFaBelegZeit = new ListView(ListViewCachingStrategy.RecycleElement)
            {
                HasUnevenRows = true,
                ItemTemplate = (DataTemplate)resources["belegFaZeitDataTemplateSelector"],
                SeparatorVisibility = SeparatorVisibility.None
            };
            ListFaBelegZeit.SetBinding(ListView.ItemsSourceProperty, "ListSource");
            ListFaBelegZeit.ItemSelected += ListFaBelegZeit_ItemSelected;

            Content = new StackLayout
            {
                Spacing = 0,
                Padding = new Thickness(0),
                Margin = new Thickness(0),

                Children =
                {
                    listHeader,
                    new StackLayout
                    {
                        HeightRequest = 52,
                        Padding = new Thickness(16),
                        Margin = new Thickness(0),
                        Spacing = 0,
                        Children =
                        {
                            FilterEntry
                        }
                    },
                    ListFaBelegZeit
                }
            };
        }

#if OTHER_VERSION // repeat of a member built in another piece of this class
        private void ListFaBelegZeit_ItemSelected(object sender, SelectedItemChangedEventArgs e)
        {
            
        }
#endif

    }
}
