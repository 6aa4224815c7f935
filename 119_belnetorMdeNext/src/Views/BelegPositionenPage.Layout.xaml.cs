/*
 * Builds the page in code: a converter and nine position templates go into the page resources and
 * a template selector, then a title bar, a filter entry and a grouped list bind to a new
 * BelegPositionenViewModel.
 */
using belnetor.Mde.Next.Behaviors;
using belnetor.Mde.Next.Controls;
using belnetor.Mde.Next.ViewModels;
using Xamarin.CommunityToolkit.Converters;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace belnetor.Mde.Next.Views
{
    public partial class BelegPositionenPage : ContentPage
    {
        /// <summary>
        /// Set once in InitializeComponent; the StyleId values on the entry and list let UI tests
        /// locate them.
        /// </summary>
        private IconedEntry FilterEntry;
        /// <summary>
        /// The selected item is synced two-way with the view model's SelectedObject.
        /// </summary>
        private ListView list;

        public BelegPositionenPage()
        {
            InitializeComponent();
        }

        /// <summary>
        /// The view model is assigned before any bindings resolve, and the page's own Resources
        /// must exist before the selector's templates are used.
        /// </summary>
        private void InitializeComponent()
        {
            var resources = new ResourceDictionary();
            resources.Add("IsNotNullOrEmptyConverter", new IsNotNullOrEmptyConverter());

            var onlineProduktionHeaderPosition = new DataTemplate(LoadOnlineProduktionHeaderPosition);
            var onlineProduktionEndePosition = new DataTemplate(LoadOnlineProduktionEndePosition);
            var kommStartPosition = new DataTemplate(LoadKommStartPosition);
            var kommEndePosition = new DataTemplate(LoadKommEndePosition);
            var verbundPosition = new DataTemplate(LoadVerbundPosition);
            var verbundEndePosition = new DataTemplate(LoadVerbundEndePosition);
            var standardPosition = new DataTemplate(LoadStandardPosition);
            var sollBelegPosition = new DataTemplate(LoadSollBelegPosition);
            var inventurLeerLagerplatzPosition = new DataTemplate(LoadInventurLeerLagerplatzPosition);

            resources.Add("OnlineProduktionHeaderPosition", onlineProduktionHeaderPosition);
            resources.Add("OnlineProduktionEndePosition", onlineProduktionEndePosition);
            resources.Add("KommStartPosition", kommStartPosition);
            resources.Add("KommEndePosition", kommEndePosition);
            resources.Add("VerbundPosition", verbundPosition);
            resources.Add("VerbundEndePosition", verbundEndePosition);
            resources.Add("StandardPosition", standardPosition);
            resources.Add("SollBelegPosition", sollBelegPosition);
            resources.Add("InventurLeerLagerplatzPosition", inventurLeerLagerplatzPosition);

            var templateSelector = new BelegPositionDataTemplateSelector
            {
                StandardPositionTemplate = standardPosition,
                SollBelegPositionTemplate = sollBelegPosition,
                KommisionierungStartTemplate = kommStartPosition,
                KommisionierungEndeTemplate = kommEndePosition,
                VerbundEndeTemplate = verbundEndePosition,
                VerbundPositionTemplate = verbundPosition,
                InventurLerrLagerplatzTemplate = inventurLeerLagerplatzPosition,
                OnlineProduktionHeaderTemplate = onlineProduktionHeaderPosition,
                OnlineProduktionEndeTemplate = onlineProduktionEndePosition
            };
            resources.Add("BelegPositionTemplateSelector", templateSelector);

            Resources = resources;

            // Title view
            var titleGrid = new Grid { RowSpacing = 0d };
            titleGrid.RowDefinitions.Add(new RowDefinition { Height = new GridLength(25) });
            titleGrid.RowDefinitions.Add(new RowDefinition { Height = new GridLength(18) });
            titleGrid.ColumnDefinitions.Add(new ColumnDefinition());
            titleGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(50) });

            var titleLabel = new Label
            {
                TextColor = Color.White,
                FontSize = 16d,
                Padding = new Thickness(0d),
                Margin = new Thickness(0d),
                LineBreakMode = LineBreakMode.TailTruncation
            };
            titleLabel.SetBinding(Label.TextProperty, "Title");
            Grid.SetRow(titleLabel, 0);
            Grid.SetColumn(titleLabel, 0);
            titleGrid.Children.Add(titleLabel);

            var subtitleLabel = new Label
            {
                TextColor = Color.White,
                FontSize = 14d,
                Padding = new Thickness(0d),
                Margin = new Thickness(0d),
                LineBreakMode = LineBreakMode.TailTruncation
            };
            subtitleLabel.SetBinding(Label.TextProperty, "Subtitle");
            Grid.SetRow(subtitleLabel, 1);
            Grid.SetColumn(subtitleLabel, 0);
            titleGrid.Children.Add(subtitleLabel);

            var addLabel = new Label
            {
                Text = "\uE854",
                TextColor = Color.White,
                FontSize = 32d,
                FontFamily = "MaterialIcons",
                VerticalOptions = LayoutOptions.Center,
                Padding = new Thickness(0d, 5d, 0d, 0d),
                HorizontalOptions = LayoutOptions.Center
            };
            var addTap = new TapGestureRecognizer();
            addTap.SetBinding(TapGestureRecognizer.CommandProperty, "AddNewPositionCommand");
            addLabel.GestureRecognizers.Add(addTap);
            Grid.SetRow(addLabel, 0);
            Grid.SetRowSpan(addLabel, 2);
            Grid.SetColumn(addLabel, 1);
            titleGrid.Children.Add(addLabel);

            var titleStack = new StackLayout { Padding = new Thickness(0d, 5d) };
            titleStack.Children.Add(titleGrid);
            NavigationPage.SetTitleView(this, titleStack);

            BindingContext = new BelegPositionenViewModel();

            // Content
            var contentStack = new StackLayout
            {
                Padding = new Thickness(0d),
                Spacing = 0d
            };

            var filterOuterStack = new StackLayout
            {
                Spacing = 0d,
                Padding = new Thickness(0d),
                Margin = new Thickness(0d)
            };

            var filterStack = new StackLayout
            {
                HeightRequest = 52d,
                BackgroundColor = (Color)Application.Current.Resources["BlueLighter"],
                Padding = new Thickness(16d),
                Margin = new Thickness(0d),
                Spacing = 0d
            };
            filterStack.SetBinding(VisualElement.IsVisibleProperty, "ShowSearchFilter");

            FilterEntry = new IconedEntry { StyleId = "FilterEntry" };
            FilterEntry.SetBinding(IconedEntry.TitleProperty, "FilterCaption");
            FilterEntry.SetValue(IconedEntry.LeftIconCodeProperty, "\uF206");
            FilterEntry.SetBinding(IconedEntry.TextProperty, "Filter");
            FilterEntry.SetValue(IconedEntry.HasFrameProperty, true);
            FilterEntry.MainFrameBorderColor = (Color)Application.Current.Resources["Blue"];
            FilterEntry.ActiveBorderColor = (Color)Application.Current.Resources["BlueDarkest"];
            FilterEntry.FrameBackgroundColor = (Color)Application.Current.Resources["White"];
            FilterEntry.SetBinding(IconedEntry.TextChangedCommandProperty, "FilterCommand");
            FilterEntry.SetBinding(IconedEntry.SubmitCommandProperty, "SubmitFilterCommand");

            filterStack.Children.Add(FilterEntry);
            filterOuterStack.Children.Add(filterStack);
            contentStack.Children.Add(filterOuterStack);

            list = new ListView(ListViewCachingStrategy.RetainElement)
            {
                StyleId = "list",
                HasUnevenRows = true,
                SeparatorVisibility = SeparatorVisibility.None,
                ItemTemplate = templateSelector,
                IsGroupingEnabled = true,
                GroupHeaderTemplate = new DataTemplate(LoadGroupHeader)
            };
            list.SetBinding(ItemsView<Cell>.ItemsSourceProperty, "MdeBelegPositionsGroupsShown");
            list.SetBinding(ListView.SelectedItemProperty, "SelectedObject", BindingMode.TwoWay);

            var itemTappedBehavior = new EventToCommandBehavior();
            itemTappedBehavior.SetValue(EventToCommandBehavior.EventNameProperty, "ItemTapped");
            itemTappedBehavior.SetBinding(EventToCommandBehavior.CommandProperty, "ItemSelectedCommand");
            list.Behaviors.Add(itemTappedBehavior);

            contentStack.Children.Add(list);

            Content = contentStack;
        }
    }
}
