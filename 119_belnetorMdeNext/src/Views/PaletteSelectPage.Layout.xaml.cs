/*
 * Builds the pallet selection page in code: a scanner entry, a recycled list whose row template a
 * selector picks per item, a total-weight bar and a confirm footer. All of these bind to a new
 * PaletteSelectViewModel that becomes the page's binding context.
 */
namespace belnetor.Mde.Next.Views
{
    using belnetor.Mde.Next.Controls;
    using Behaviors;
    using Tools;
    using ViewModels;
    using Xamarin.CommunityToolkit.Extensions;
    using Xamarin.Forms;
    using Xamarin.Forms.Internals;
    using Xamarin.Forms.Xaml;

    public partial class PaletteSelectPage : ContentPage
    {
        /// <summary>
        /// Created and registered by name in InitializeComponent, so it is null until the
        /// constructor has run.
        /// </summary>
        private IconedEntry FilterEntry;
        /// <summary>
        /// Recycles item cells, so templates must rely on bindings rather than per-cell state.
        /// </summary>
        private ListView list;

        public PaletteSelectPage()
        {
            this.InitializeComponent();
        }

        /// <summary>
        /// Builds the view in code and registers FilterEntry and list by name in the page's name
        /// scope, so name lookups behave as with XAML.
        /// </summary>
        private void InitializeComponent()
        {
            this.FilterEntry = new IconedEntry();
            this.list = new ListView(ListViewCachingStrategy.RecycleElement);

            INameScope nameScope = NameScope.GetNameScope(this) ?? new NameScope();
            NameScope.SetNameScope(this, nameScope);
            nameScope.RegisterName("FilterEntry", this.FilterEntry);
            if (this.FilterEntry.StyleId == null)
            {
                this.FilterEntry.StyleId = "FilterEntry";
            }
            nameScope.RegisterName("list", this.list);
            if (this.list.StyleId == null)
            {
                this.list.StyleId = "list";
            }

            var resources = new ResourceDictionary();
            this.Resources = resources;
            resources.Add("VaterPaletteTemplate", new DataTemplate(this.LoadVaterPaletteTemplate));
            resources.Add("MischPaletteTemplate", new DataTemplate(this.LoadMischPaletteTemplate));
            resources.Add("PalettePositionTemplate", new DataTemplate(this.LoadPalettePositionTemplate));
            resources.Add("PaletteTemplateSelector", new PaletteSelectDataTemplateSelector
            {
                MischpaletteTemplate = (DataTemplate)resources["MischPaletteTemplate"],
                PalettePositionTemplate = (DataTemplate)resources["PalettePositionTemplate"],
                VaterPaletteTemplate = (DataTemplate)resources["VaterPaletteTemplate"]
            });

            // Title view
            var titleGrid = new Grid
            {
                RowSpacing = 0,
                RowDefinitions =
                {
                    new RowDefinition { Height = new GridLength(25) },
                    new RowDefinition { Height = new GridLength(18) }
                },
                ColumnDefinitions =
                {
                    new ColumnDefinition(),
                    new ColumnDefinition { Width = new GridLength(50) }
                }
            };

            var titleLabel = new Label { TextColor = Color.White, FontSize = 16, Padding = 0, Margin = 0, LineBreakMode = LineBreakMode.TailTruncation };
            titleLabel.SetBinding(Label.TextProperty, "Title");
            Grid.SetRow(titleLabel, 0);
            Grid.SetColumn(titleLabel, 0);
            titleGrid.Children.Add(titleLabel);

            var subtitleLabel = new Label { TextColor = Color.White, FontSize = 14, Padding = 0, Margin = 0, LineBreakMode = LineBreakMode.TailTruncation };
            subtitleLabel.SetBinding(Label.TextProperty, "Subtitle");
            Grid.SetRow(subtitleLabel, 1);
            Grid.SetColumn(subtitleLabel, 0);
            titleGrid.Children.Add(subtitleLabel);

            NavigationPage.SetTitleView(this, new StackLayout { Padding = new Thickness(0, 5), Children = { titleGrid } });

            this.BindingContext = new PaletteSelectViewModel();

            // Scanner input
            this.FilterEntry.SetBinding(IconedEntry.TitleProperty, ((IMarkupExtension<BindingBase>)new TranslateExtension { Text = "Artikel_NVE" }).ProvideValue(null));
            this.FilterEntry.SetValue(IconedEntry.LeftIconCodeProperty, "\uF206");
            this.FilterEntry.SetBinding(IconedEntry.TextProperty, "ScannerInput");
            this.FilterEntry.SetValue(IconedEntry.HasFrameProperty, true);
            this.FilterEntry.MainFrameBorderColor = (Color)Application.Current.Resources["Blue"];
            this.FilterEntry.ActiveBorderColor = (Color)Application.Current.Resources["BlueDarkest"];
            this.FilterEntry.FrameBackgroundColor = (Color)Application.Current.Resources["White"];
            this.FilterEntry.SetBinding(IconedEntry.SubmitCommandProperty, "SubmitScannerInputCommand");

            var scannerLayout = new StackLayout
            {
                HeightRequest = 52,
                BackgroundColor = (Color)Application.Current.Resources["BlueLighter"],
                Padding = 16,
                Margin = 0,
                Spacing = 0,
                Children = { this.FilterEntry }
            };

            // Pallet list
            this.list.HasUnevenRows = true;
            this.list.ItemTemplate = (DataTemplate)resources["PaletteTemplateSelector"];
            this.list.SetBinding(ListView.ItemsSourceProperty, "PalettenShowList");
            this.list.SetBinding(ListView.SelectedItemProperty, "SelectedObject", BindingMode.TwoWay);
            this.list.SeparatorVisibility = SeparatorVisibility.None;
            var itemTappedBehavior = new EventToCommandBehavior();
            itemTappedBehavior.SetValue(EventToCommandBehavior.EventNameProperty, "ItemTapped");
            itemTappedBehavior.SetBinding(EventToCommandBehavior.CommandProperty, "ItemSelectedCommand");
            this.list.Behaviors.Add(itemTappedBehavior);

            // Total weight
            var weightLabel = new Label
            {
                FontSize = 18,
                FontAttributes = FontAttributes.Bold,
                TextColor = (Color)Application.Current.Resources["BlueDarkest"],
                LineBreakMode = LineBreakMode.TailTruncation,
                MinimumHeightRequest = 24,
                HorizontalOptions = LayoutOptions.EndAndExpand
            };
            weightLabel.SetBinding(Label.TextProperty, "GewichtGesamtShow");

            var weightLayout = new StackLayout
            {
                Margin = 0,
                Padding = 5,
                Spacing = 2,
                HeightRequest = 24,
                BackgroundColor = (Color)Application.Current.Resources["BlueLighter"],
                Children = { weightLabel }
            };

            // Footer
            var progressBar = new ProgressBar
            {
                ProgressColor = (Color)Application.Current.Resources["Success"],
                HeightRequest = 5
            };
            progressBar.SetBinding(ProgressBar.ProgressProperty, "Progress");

            var confirmButton = new IconButton
            {
                BackgroundColor = (Color)Application.Current.Resources["BlueDarkest"],
                TextColor = (Color)Application.Current.Resources["Success"],
                VerticalOptions = LayoutOptions.Center
            };
            confirmButton.SetValue(IconButton.IconCodeProperty, "\uE86C");
            confirmButton.SetBinding(IconButton.TextProperty, ((IMarkupExtension<BindingBase>)new TranslateExtension { Text = "CaptionConfirm" }).ProvideValue(null));
            confirmButton.SetValue(IconButton.IconSizeProperty, 28);
            confirmButton.SetValue(IconButton.FontSizeProperty, 20);
            confirmButton.SetBinding(View.HorizontalOptionsProperty, "MdeUserHandMode");
            confirmButton.SetBinding(IconButton.CommandProperty, "SubmitCommand");

            var buttonLayout = new StackLayout
            {
                VerticalOptions = LayoutOptions.Center,
                Orientation = StackOrientation.Horizontal,
                Padding = new Thickness(16, 1),
                Children = { confirmButton }
            };

            var footerInner = new StackLayout
            {
                HorizontalOptions = LayoutOptions.FillAndExpand,
                VerticalOptions = LayoutOptions.End,
                BackgroundColor = (Color)Application.Current.Resources["BlueDarkest"],
                Margin = 0,
                Padding = 0,
                Spacing = 2,
                HeightRequest = 48,
                Children = { progressBar, buttonLayout }
            };

            var footerLayout = new StackLayout
            {
                Spacing = 0,
                Padding = 0,
                Margin = 0,
                Children = { footerInner }
            };

            this.Content = new StackLayout
            {
                Spacing = 0,
                Padding = 0,
                Margin = 0,
                Children = { scannerLayout, this.list, weightLayout, footerLayout }
            };
        }
    }
}
