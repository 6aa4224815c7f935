/*
 * Builds the page's visual tree in code: a title bar with caption, bound employee name and a
 * switch icon, two tappable mode tabs with underline indicators, a filter entry and a list. The
 * item templates and their selector are added to the page resources before the list looks them up.
 * A fresh view model becomes the binding context for every bound path.
 */
using Xamarin.CommunityToolkit.Extensions;
using Xamarin.Forms;
using Xamarin.Forms.Internals;
using Xamarin.Forms.Xaml;
using belnetor.Mde.Next.Controls;
using belnetor.Mde.Next.Tools;
using belnetor.Mde.Next.ViewModels;

namespace belnetor.Mde.Next.Views {

    public partial class PpsZeiterfassungBatchListPage : ContentPage {

        private void InitializeComponent() {
            var viewModel = new PpsZeitErfassungBatchListViewModel();
            var resources = new ResourceDictionary();

            changeMitarbeiter = new Label();
            FilterEntry = new IconedEntry();
            ListPpsZeiterfassungBatch = new ListView(ListViewCachingStrategy.RecycleElement);

            INameScope nameScope = NameScope.GetNameScope(this) ?? new NameScope();
            NameScope.SetNameScope(this, nameScope);
            nameScope.RegisterName("changeMitarbeiter", changeMitarbeiter);
            if (changeMitarbeiter.StyleId == null) {
                changeMitarbeiter.StyleId = "changeMitarbeiter";
            }
            nameScope.RegisterName("FilterEntry", FilterEntry);
            if (FilterEntry.StyleId == null) {
                FilterEntry.StyleId = "FilterEntry";
            }
            nameScope.RegisterName("ListPpsZeiterfassungBatch", ListPpsZeiterfassungBatch);
            if (ListPpsZeiterfassungBatch.StyleId == null) {
                ListPpsZeiterfassungBatch.StyleId = "ListPpsZeiterfassungBatch";
            }

            Resources = resources;

            var arbeitsgangLoader = new ArbeitsgangTemplateLoader();
            var arbeitsgangTemplate = new DataTemplate(arbeitsgangLoader.LoadDataTemplate);
            arbeitsgangLoader.parentValues = new object[] { arbeitsgangTemplate, resources, this };
            arbeitsgangLoader.root = this;
            resources.Add("Arbeitsgang", arbeitsgangTemplate);

            var rueckmeldungBatchLoader = new RueckmeldungBatchTemplateLoader();
            var rueckmeldungBatchTemplate = new DataTemplate(rueckmeldungBatchLoader.LoadDataTemplate);
            rueckmeldungBatchLoader.parentValues = new object[] { rueckmeldungBatchTemplate, resources, this };
            rueckmeldungBatchLoader.root = this;
            resources.Add("RueckmeldungBatch", rueckmeldungBatchTemplate);

            var templateSelector = new BelegPpsZeitBatchDataTemplateSelector();
            templateSelector.StartedTemplate = (DataTemplate)FindResource("RueckmeldungBatch");
            templateSelector.NewTemplate = (DataTemplate)FindResource("Arbeitsgang");
            resources.Add("PpsZeitRmBatchDataTemplateSelector", templateSelector);

            BindingContext = viewModel;
            Resources = resources;

            // Title view
            var titleStack = new StackLayout { Padding = new Thickness(0, 5) };
            var titleGrid = new Grid { RowSpacing = 0 };
            titleGrid.RowDefinitions.Add(new RowDefinition { Height = 25 });
            titleGrid.RowDefinitions.Add(new RowDefinition { Height = 18 });
            titleGrid.ColumnDefinitions.Add(new ColumnDefinition());
            titleGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = 50 });

            var captionLabel = new Label {
                TextColor = Color.White,
                FontSize = 16,
                Padding = new Thickness(0),
                Margin = new Thickness(0)
            };
            Grid.SetRow(captionLabel, 0);
            Grid.SetColumn(captionLabel, 0);
            captionLabel.SetBinding(Label.TextProperty, Translate("CaptionSelectArbeitsgang"));
            titleGrid.Children.Add(captionLabel);

            var mitarbeiterLabel = new Label {
                TextColor = Color.White,
                FontSize = 12,
                Padding = new Thickness(0),
                Margin = new Thickness(0)
            };
            Grid.SetRow(mitarbeiterLabel, 1);
            Grid.SetColumn(mitarbeiterLabel, 0);
            mitarbeiterLabel.SetBinding(Label.TextProperty, "Mitarbeiter");
            titleGrid.Children.Add(mitarbeiterLabel);

            Grid.SetRow(changeMitarbeiter, 0);
            Grid.SetColumn(changeMitarbeiter, 1);
            Grid.SetRowSpan(changeMitarbeiter, 2);
            changeMitarbeiter.Text = "\uE9ED";
            changeMitarbeiter.FontSize = 24;
            changeMitarbeiter.TextColor = Color.White;
            changeMitarbeiter.FontFamily = "MaterialIcons";
            changeMitarbeiter.VerticalOptions = LayoutOptions.Center;
            changeMitarbeiter.Padding = new Thickness(0);
            changeMitarbeiter.HorizontalOptions = LayoutOptions.Center;
            var switchMitarbeiterTap = new TapGestureRecognizer();
            switchMitarbeiterTap.SetBinding(TapGestureRecognizer.CommandProperty, "SwitchMitarbeiterCommand");
            changeMitarbeiter.GestureRecognizers.Add(switchMitarbeiterTap);
            titleGrid.Children.Add(changeMitarbeiter);

            titleStack.Children.Add(titleGrid);
            NavigationPage.SetTitleView(this, titleStack);

            // Content
            var contentStack = new StackLayout {
                Spacing = 0,
                Padding = new Thickness(0),
                Margin = new Thickness(0)
            };

            var headerStack = new StackLayout {
                Spacing = 0,
                Padding = new Thickness(0),
                Margin = new Thickness(0)
            };
            headerStack.SetBinding(VisualElement.IsVisibleProperty, "ListHeaderVisible");

            var modeGrid = new Grid {
                Margin = new Thickness(0, 0, 0, 0),
                RowSpacing = 0,
                HorizontalOptions = LayoutOptions.Start
            };
            modeGrid.BackgroundColor = (Color)FindResource("BlueLight");
            modeGrid.RowDefinitions.Add(new RowDefinition { Height = 45 });
            modeGrid.RowDefinitions.Add(new RowDefinition { Height = 3 });
            modeGrid.ColumnDefinitions.Add(new ColumnDefinition());
            modeGrid.ColumnDefinitions.Add(new ColumnDefinition());

            var newLabel = CreateModeLabel("CaptionFAUnbearbeitet", ZeitRuckmeldungBatchMode.New);
            Grid.SetRow(newLabel, 0);
            Grid.SetColumn(newLabel, 0);
            modeGrid.Children.Add(newLabel);

            var newIndicator = CreateModeIndicator("ShowNotStarted");
            Grid.SetRow(newIndicator, 1);
            Grid.SetColumn(newIndicator, 0);
            modeGrid.Children.Add(newIndicator);

            var startedLabel = CreateModeLabel("CaptionFAGestartet", ZeitRuckmeldungBatchMode.Started);
            Grid.SetRow(startedLabel, 0);
            Grid.SetColumn(startedLabel, 1);
            modeGrid.Children.Add(startedLabel);

            var startedIndicator = CreateModeIndicator("ShowStarted");
            Grid.SetRow(startedIndicator, 1);
            Grid.SetColumn(startedIndicator, 1);
            modeGrid.Children.Add(startedIndicator);

            headerStack.Children.Add(modeGrid);
            contentStack.Children.Add(headerStack);

            var filterStack = new StackLayout {
                HeightRequest = 52,
                Padding = new Thickness(16),
                Margin = new Thickness(0),
                Spacing = 0
            };
            FilterEntry.SetBinding(IconedEntry.TitleProperty, Translate("CaptionArbeitsgang"));
            FilterEntry.SetValue(IconedEntry.LeftIconCodeProperty, "\uF206");
            FilterEntry.SetBinding(IconedEntry.TextProperty, "ArbeitsgaengeFilter");
            FilterEntry.SetValue(IconedEntry.HasFrameProperty, true);
            FilterEntry.MainFrameBorderColor = (Color)FindResource("Blue");
            FilterEntry.ActiveBorderColor = (Color)FindResource("BlueDarkest");
            FilterEntry.FrameBackgroundColor = (Color)FindResource("BlueLighter");
            FilterEntry.SetBinding(IconedEntry.TextChangedCommandProperty, "FilterCommand");
            FilterEntry.SetBinding(IconedEntry.SubmitCommandProperty, "SubmitArbeitsgangFilterCommand");
            filterStack.Children.Add(FilterEntry);
            contentStack.Children.Add(filterStack);

            ListPpsZeiterfassungBatch.HasUnevenRows = true;
            ListPpsZeiterfassungBatch.ItemTemplate = (DataTemplate)FindResource("PpsZeitRmBatchDataTemplateSelector");
            ListPpsZeiterfassungBatch.SetBinding(ListView.ItemsSourceProperty, "ListSource");
            ListPpsZeiterfassungBatch.SeparatorVisibility = SeparatorVisibility.None;
            ListPpsZeiterfassungBatch.SetBinding(ListView.SelectedItemProperty, new Binding("ItemSelected", BindingMode.TwoWay));
            contentStack.Children.Add(ListPpsZeiterfassungBatch);

            Content = contentStack;
        }

        /// <summary>
        /// The tab's mode value is passed as the command parameter to SetModeCommand, so one
        /// command serves both tabs.
        /// </summary>
        private Label CreateModeLabel(string captionKey, ZeitRuckmeldungBatchMode mode) {
            var label = new Label {
                TextTransform = TextTransform.Uppercase,
                FontSize = 14,
                FontAttributes = FontAttributes.Bold,
                HorizontalTextAlignment = TextAlignment.Center,
                HorizontalOptions = LayoutOptions.FillAndExpand,
                VerticalOptions = LayoutOptions.CenterAndExpand
            };
            label.SetBinding(Label.TextProperty, Translate(captionKey));
            label.TextColor = (Color)FindResource("BlueDarkest");
            var tap = new TapGestureRecognizer { CommandParameter = mode };
            tap.SetBinding(TapGestureRecognizer.CommandProperty, "SetModeCommand");
            label.GestureRecognizers.Add(tap);
            return label;
        }

        /// <summary>
        /// This box acts as an underline that shows only while the bound flag is true.
        /// </summary>
        private BoxView CreateModeIndicator(string visibilityPath) {
            var indicator = new BoxView {
                HeightRequest = 3,
                HorizontalOptions = LayoutOptions.FillAndExpand
            };
            indicator.SetBinding(VisualElement.IsVisibleProperty, visibilityPath);
            indicator.BackgroundColor = (Color)FindResource("BlueDarkest");
            return indicator;
        }

        private static BindingBase Translate(string key) {
            return ((IMarkupExtension<BindingBase>)new TranslateExtension { Text = key }).ProvideValue(null);
        }

        /// <summary>
        /// Page resources win over application resources.
        /// </summary>
        private object FindResource(string key) {
            if (Resources != null && Resources.TryGetValue(key, out var value)) {
                return value;
            }
            return Application.Current.Resources[key];
        }
    }
}
