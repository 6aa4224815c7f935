/*
 * Builds the article multi-select page in code. Resources hold two row templates and a selector,
 * and the list uses the selector to pick between them. A scanner entry, the list and a button bar
 * are stacked below a title view bound to Title and Subtitle. The list feeds taps to
 * ItemSelectedCommand and two-way binds the selection to SelectedObject. The bar has a right-hand
 * and a left-hand button row, shown through MdeUserHandModeRight and MdeUserHandModeLeft, each
 * with the "all" and "confirm" buttons in mirrored order.
 */
using System;

using Rg.Plugins.Popup.Pages;
using Rg.Plugins.Popup.Services;

using Xamarin.CommunityToolkit.Extensions;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

using belnetor.Mde.Next.Behaviors;
using belnetor.Mde.Next.Controls;
using belnetor.Mde.Next.ViewModels;

namespace belnetor.Mde.Next.Views
{
    public partial class ArtikelMultiSelectPage : ContentPage
    {
        /// <summary>
        /// Builds the page in code instead of loading XAML. Both templates must exist before the
        /// selector is created, since it holds them directly. BindingContext is set before the
        /// entry and list bind, so those bindings resolve against the view model.
        /// </summary>
        private void InitializeComponent()
        {
            var resources = new ResourceDictionary();

            var variantenLoader = new ArtikelVariantenBestandTemplateLoader { root = this };
            var artikelVariantenBestandTemplate = new DataTemplate(variantenLoader.LoadDataTemplate);
            variantenLoader.parentValues = new object[] { artikelVariantenBestandTemplate, resources, this };
            resources.Add("ArtikelVariantenBestandTemplate", artikelVariantenBestandTemplate);

            var bestandLoader = new ArtikelBestandTemplateLoader { root = this };
            var artikelBestandTemplate = new DataTemplate(bestandLoader.LoadDataTemplate);
            bestandLoader.parentValues = new object[] { artikelBestandTemplate, resources, this };
            resources.Add("ArtikelBestandTemplate", artikelBestandTemplate);

            var selector = new ArtikelBestandMultiSelector
            {
                ArtikelBestandTemplate = artikelBestandTemplate,
                ArtikelVariantenBestandTemplate = artikelVariantenBestandTemplate
            };
            resources.Add("ArtikelBestandMultiSelector", selector);

            Resources = resources;

            // Title view
            var titleLabel = new Label
            {
                TextColor = Color.White,
                FontSize = 16,
                Padding = new Thickness(0),
                Margin = new Thickness(0),
                LineBreakMode = LineBreakMode.TailTruncation
            };
            titleLabel.SetBinding(Label.TextProperty, "Title");
            Grid.SetRow(titleLabel, 0);
            Grid.SetColumn(titleLabel, 0);

            var subtitleLabel = new Label
            {
                TextColor = Color.White,
                FontSize = 14,
                Padding = new Thickness(0),
                Margin = new Thickness(0),
                LineBreakMode = LineBreakMode.TailTruncation
            };
            subtitleLabel.SetBinding(Label.TextProperty, "Subtitle");
            Grid.SetRow(subtitleLabel, 1);
            Grid.SetColumn(subtitleLabel, 0);

            var titleGrid = new Grid
            {
                RowSpacing = 0,
                RowDefinitions =
                {
                    new RowDefinition { Height = 25 },
                    new RowDefinition { Height = 18 }
                },
                ColumnDefinitions =
                {
                    new ColumnDefinition(),
                    new ColumnDefinition { Width = 50 }
                }
            };
            titleGrid.Children.Add(titleLabel);
            titleGrid.Children.Add(subtitleLabel);

            var titleLayout = new StackLayout { Padding = new Thickness(0, 5) };
            titleLayout.Children.Add(titleGrid);
            NavigationPage.SetTitleView(this, titleLayout);

            BindingContext = new ArtikelMultiSelectViewModel();

            // Scanner input
            var filterEntry = new IconedEntry
            {
                StyleId = "FilterEntry",
                MainFrameBorderColor = ResourceColor("Blue"),
                ActiveBorderColor = ResourceColor("BlueDarkest"),
                FrameBackgroundColor = ResourceColor("White")
            };
            filterEntry.SetBinding(IconedEntry.TitleProperty, Translate("Artikel_NVE"));
            filterEntry.SetValue(IconedEntry.LeftIconCodeProperty, "\uF206");
            filterEntry.SetBinding(IconedEntry.TextProperty, "ScannerInput");
            filterEntry.SetValue(IconedEntry.HasFrameProperty, true);
            filterEntry.SetBinding(IconedEntry.SubmitCommandProperty, "SubmitScannerInputCommand");

            var entryLayout = new StackLayout
            {
                HeightRequest = 52,
                BackgroundColor = ResourceColor("BlueLighter"),
                Padding = new Thickness(16),
                Margin = new Thickness(0),
                Spacing = 0
            };
            entryLayout.Children.Add(filterEntry);

            // Article list
            var articleList = new ListView(ListViewCachingStrategy.RecycleElement)
            {
                StyleId = "list",
                HasUnevenRows = true,
                ItemTemplate = selector,
                SeparatorVisibility = SeparatorVisibility.None
            };
            articleList.SetBinding(ItemsView<Cell>.ItemsSourceProperty, "ArtikelnShowList");
            articleList.SetBinding(ListView.SelectedItemProperty, new Binding("SelectedObject", BindingMode.TwoWay));

            var itemTappedBehavior = new EventToCommandBehavior();
            itemTappedBehavior.SetValue(EventToCommandBehavior.EventNameProperty, "ItemTapped");
            itemTappedBehavior.SetBinding(EventToCommandBehavior.CommandProperty, "ItemSelectedCommand");
            articleList.Behaviors.Add(itemTappedBehavior);

            // Button bar
            var buttonBar = new StackLayout
            {
                HorizontalOptions = LayoutOptions.FillAndExpand,
                VerticalOptions = LayoutOptions.End,
                BackgroundColor = ResourceColor("BlueDarkest"),
                Margin = new Thickness(0),
                Padding = new Thickness(0),
                Spacing = 10,
                HeightRequest = 52
            };
            buttonBar.Children.Add(CreateProgressBar());

            var rightHandLayout = new StackLayout
            {
                VerticalOptions = LayoutOptions.Center,
                Orientation = StackOrientation.Horizontal,
                Padding = new Thickness(12, 0)
            };
            rightHandLayout.SetBinding(VisualElement.IsVisibleProperty, "MdeUserHandModeRight");
            rightHandLayout.Children.Add(CreateIconButton("\uE877", "CaptionAll", LayoutOptions.StartAndExpand, "SelectAllCommand"));
            rightHandLayout.Children.Add(CreateIconButton("\uE86C", "CaptionConfirm", LayoutOptions.EndAndExpand, "SubmitCommand"));
            buttonBar.Children.Add(rightHandLayout);

            var leftHandLayout = new StackLayout
            {
                VerticalOptions = LayoutOptions.Center,
                Orientation = StackOrientation.Horizontal,
                Padding = new Thickness(12, 0)
            };
            leftHandLayout.SetBinding(VisualElement.IsVisibleProperty, "MdeUserHandModeLeft");
            leftHandLayout.Children.Add(CreateProgressBar());

            var leftHandButtons = new StackLayout
            {
                VerticalOptions = LayoutOptions.Center,
                Orientation = StackOrientation.Horizontal,
                Padding = new Thickness(16, 1)
            };
            leftHandButtons.Children.Add(CreateIconButton("\uE86C", "CaptionConfirm", LayoutOptions.StartAndExpand, "SubmitCommand"));
            leftHandButtons.Children.Add(CreateIconButton("\uE877", "CaptionAll", LayoutOptions.EndAndExpand, "SelectAllCommand"));
            leftHandLayout.Children.Add(leftHandButtons);
            buttonBar.Children.Add(leftHandLayout);

            var content = new StackLayout
            {
                Spacing = 0,
                Padding = new Thickness(0),
                Margin = new Thickness(0)
            };
            content.Children.Add(entryLayout);
            content.Children.Add(articleList);
            content.Children.Add(buttonBar);

            FilterEntry = filterEntry;
            list = articleList;

            Content = content;
        }

        /// <summary>
        /// Full progress, so the bar shows as a solid coloured strip.
        /// </summary>
        private ProgressBar CreateProgressBar()
        {
            return new ProgressBar
            {
                ProgressColor = ResourceColor("Success"),
                Progress = 1,
                HeightRequest = 5
            };
        }

        /// <summary>
        /// Icon code and sizes are fixed values. The caption is a translated binding, and the
        /// command is a binding path resolved against the view model set as BindingContext.
        /// </summary>
        private IconButton CreateIconButton(string iconCode, string captionKey, LayoutOptions horizontalOptions, string commandPath)
        {
            var button = new IconButton
            {
                BackgroundColor = ResourceColor("BlueDarkest"),
                TextColor = ResourceColor("Success")
            };
            button.SetValue(IconButton.IconCodeProperty, iconCode);
            button.SetBinding(IconButton.TextProperty, Translate(captionKey));
            button.SetValue(IconButton.IconSizeProperty, 28);
            button.SetValue(IconButton.FontSizeProperty, 20);
            button.SetValue(View.HorizontalOptionsProperty, horizontalOptions);
            button.SetValue(View.VerticalOptionsProperty, LayoutOptions.Center);
            button.SetBinding(IconButton.CommandProperty, commandPath);
            return button;
        }

        /// <summary>
        /// Throws if the key is missing from the application resources or its value is not a Color.
        /// </summary>
        private static Color ResourceColor(string key)
        {
            return (Color)Application.Current.Resources[key];
        }

        private static BindingBase Translate(string key)
        {
            // ProvideValue gets null because the extension is called outside XAML and no service
            // provider exists.
            return ((IMarkupExtension<BindingBase>)new TranslateExtension { Text = key }).ProvideValue(null);
        }
	}
}
