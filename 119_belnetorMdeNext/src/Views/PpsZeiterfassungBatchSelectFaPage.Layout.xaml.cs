/*
 * Builds the page in code, binding its title, mode tabs, filter entry, template-selected list and
 * confirm button to a new view model.
 */
using System.Collections.Generic;

using belnetor.Mde.Next.Behaviors;
using belnetor.Mde.Next.Controls;
using belnetor.Mde.Next.ViewModels;
using Xamarin.CommunityToolkit.Extensions;
using Xamarin.Forms;
using Xamarin.Forms.Internals;
using Xamarin.Forms.Xaml;

namespace belnetor.Mde.Next.Views {
    public partial class PpsZeiterfassungBatchSelectFaPage : ContentPage {
        /// <summary>
        /// Resources is assigned before the StaticResource lookups, so the selector finds both row
        /// templates in the page's own dictionary.
        /// </summary>
        private void InitializeComponent() {
            object StaticResource(string key) {
                if (Resources != null && Resources.TryGetValue(key, out var value))
                    return value;
                return Application.Current.Resources[key];
            }

            BindingBase Translate(string key) =>
                ((IMarkupExtension<BindingBase>)new TranslateExtension { Text = key }).ProvideValue(null);

            var viewModel = new PpsZeitBatchSelectFaViewModel();
            var erfasstTemplate = new DataTemplate();
            var stammTemplate = new DataTemplate();
            var templateSelector = new PpsZeitBatchSelectFaDataTemplateSelector();
            var resources = new ResourceDictionary();

            var titleLabel = new Label();
            var labelSubtitle = new Label();
            var grdTop = new Grid();
            var stackTop = new StackLayout();

            var labelErfasst = new Label();
            var tapErfasst = new TapGestureRecognizer();
            var boxErfasst = new BoxView();
            var labelStammdaten = new Label();
            var tapStammdaten = new TapGestureRecognizer();
            var boxStammdaten = new BoxView();
            var grdHeader = new Grid();
            var stackViewSelected = new StackLayout();

            var iconedEntry = new IconedEntry();
            var stackFilter = new StackLayout();

            var itemTappedBehavior = new EventToCommandBehavior();
            var list = new ListView(ListViewCachingStrategy.RecycleElement);

            var iconButton = new IconButton();
            var stackConfirmButton = new StackLayout();
            var stackConfirm = new StackLayout();
            var stackEntry = new StackLayout();
            var stackContent = new StackLayout();

            INameScope nameScope = NameScope.GetNameScope(this);
            if (nameScope == null)
                nameScope = new NameScope();
            NameScope.SetNameScope(this, nameScope);
            nameScope.RegisterName("FilterString", iconedEntry);
            if (iconedEntry.StyleId == null) iconedEntry.StyleId = "FilterString";
            nameScope.RegisterName("list", list);
            if (list.StyleId == null) list.StyleId = "list";
            FilterString = iconedEntry;
            this.list = list;

            // Resources
            Resources = resources;
            var erfasstTemplateLoader = new ErfasstTemplateLoader {
                parentValues = new object[] { erfasstTemplate, resources, this },
                root = this
            };
            ((IDataTemplate)erfasstTemplate).LoadTemplate = erfasstTemplateLoader.LoadDataTemplate;
            resources.Add("ErfasstTemplate", erfasstTemplate);
            var stammTemplateLoader = new StammTemplateLoader {
                parentValues = new object[] { stammTemplate, resources, this },
                root = this
            };
            ((IDataTemplate)stammTemplate).LoadTemplate = stammTemplateLoader.LoadDataTemplate;
            resources.Add("StammTemplate", stammTemplate);
            templateSelector.ErfasstTemplate = (DataTemplate)StaticResource("ErfasstTemplate");
            templateSelector.StammdatenTemplate = (DataTemplate)StaticResource("StammTemplate");
            resources.Add("PpsZeitBatchTemplateSelector", templateSelector);

            BindingContext = viewModel;

            // Title view
            stackTop.Padding = new Thickness(0, 5);
            grdTop.RowSpacing = 0;
            grdTop.RowDefinitions.Add(new RowDefinition { Height = 25 });
            grdTop.RowDefinitions.Add(new RowDefinition { Height = 18 });
            grdTop.ColumnDefinitions.Add(new ColumnDefinition());
            grdTop.ColumnDefinitions.Add(new ColumnDefinition { Width = 50 });

            Grid.SetRow(titleLabel, 0);
            Grid.SetColumn(titleLabel, 0);
            titleLabel.SetBinding(Label.TextProperty, "Title");
            titleLabel.TextColor = Color.White;
            titleLabel.FontSize = 16;
            titleLabel.Padding = new Thickness(0);
            titleLabel.Margin = new Thickness(0);
            titleLabel.LineBreakMode = LineBreakMode.TailTruncation;
            grdTop.Children.Add(titleLabel);

            Grid.SetRow(labelSubtitle, 1);
            Grid.SetColumn(labelSubtitle, 0);
            labelSubtitle.SetBinding(Label.TextProperty, "Subtitle");
            labelSubtitle.TextColor = Color.White;
            labelSubtitle.FontSize = 14;
            labelSubtitle.Padding = new Thickness(0);
            labelSubtitle.Margin = new Thickness(0);
            labelSubtitle.LineBreakMode = LineBreakMode.TailTruncation;
            grdTop.Children.Add(labelSubtitle);

            stackTop.Children.Add(grdTop);
            NavigationPage.SetTitleView(this, stackTop);

            // Content
            stackContent.Spacing = 0;
            stackContent.Padding = new Thickness(0);
            stackContent.Margin = new Thickness(0);

            stackViewSelected.SetBinding(VisualElement.IsVisibleProperty, "ListHeaderVisible");
            stackViewSelected.Spacing = 0;
            stackViewSelected.Padding = new Thickness(0);
            stackViewSelected.Margin = new Thickness(0);

            grdHeader.Margin = new Thickness(0, 0, 0, 0);
            grdHeader.RowSpacing = 0;
            grdHeader.HorizontalOptions = LayoutOptions.Start;
            grdHeader.BackgroundColor = (Color)StaticResource("BlueLight");
            grdHeader.RowDefinitions.Add(new RowDefinition { Height = 45 });
            grdHeader.RowDefinitions.Add(new RowDefinition { Height = 3 });
            grdHeader.ColumnDefinitions.Add(new ColumnDefinition());
            grdHeader.ColumnDefinitions.Add(new ColumnDefinition());

            Grid.SetRow(labelErfasst, 0);
            Grid.SetColumn(labelErfasst, 0);
            labelErfasst.SetBinding(Label.TextProperty, Translate("Erfasst"));
            labelErfasst.TextTransform = TextTransform.Uppercase;
            labelErfasst.FontSize = 14;
            labelErfasst.FontAttributes = FontAttributes.Bold;
            labelErfasst.TextColor = (Color)StaticResource("BlueDarkest");
            labelErfasst.HorizontalTextAlignment = TextAlignment.Center;
            labelErfasst.HorizontalOptions = LayoutOptions.FillAndExpand;
            labelErfasst.VerticalOptions = LayoutOptions.CenterAndExpand;
            tapErfasst.SetBinding(TapGestureRecognizer.CommandProperty, "SetModeCommand");
            tapErfasst.CommandParameter = PpsZeitSelectFaMode.Erfasst;
            labelErfasst.GestureRecognizers.Add(tapErfasst);
            grdHeader.Children.Add(labelErfasst);

            Grid.SetRow(boxErfasst, 1);
            Grid.SetColumn(boxErfasst, 0);
            boxErfasst.SetBinding(VisualElement.IsVisibleProperty, "ShowErfasst");
            boxErfasst.BackgroundColor = (Color)StaticResource("BlueDarkest");
            boxErfasst.HeightRequest = 3;
            boxErfasst.HorizontalOptions = LayoutOptions.FillAndExpand;
            grdHeader.Children.Add(boxErfasst);

            Grid.SetRow(labelStammdaten, 0);
            Grid.SetColumn(labelStammdaten, 1);
            labelStammdaten.SetBinding(Label.TextProperty, Translate("CaptionFertigungsauftraege"));
            labelStammdaten.TextTransform = TextTransform.Uppercase;
            labelStammdaten.FontSize = 14;
            labelStammdaten.FontAttributes = FontAttributes.Bold;
            labelStammdaten.TextColor = (Color)StaticResource("BlueDarkest");
            labelStammdaten.HorizontalTextAlignment = TextAlignment.Center;
            labelStammdaten.HorizontalOptions = LayoutOptions.FillAndExpand;
            labelStammdaten.VerticalOptions = LayoutOptions.CenterAndExpand;
            tapStammdaten.SetBinding(TapGestureRecognizer.CommandProperty, "SetModeCommand");
            tapStammdaten.CommandParameter = PpsZeitSelectFaMode.Stammdaten;
            labelStammdaten.GestureRecognizers.Add(tapStammdaten);
            grdHeader.Children.Add(labelStammdaten);

            Grid.SetRow(boxStammdaten, 1);
            Grid.SetColumn(boxStammdaten, 1);
            boxStammdaten.SetBinding(VisualElement.IsVisibleProperty, "ShowStammdaten");
            boxStammdaten.BackgroundColor = (Color)StaticResource("BlueDarkest");
            boxStammdaten.HeightRequest = 3;
            boxStammdaten.HorizontalOptions = LayoutOptions.FillAndExpand;
            grdHeader.Children.Add(boxStammdaten);

            stackViewSelected.Children.Add(grdHeader);
            stackContent.Children.Add(stackViewSelected);

            // Filter
            stackFilter.HeightRequest = 52;
            stackFilter.BackgroundColor = (Color)StaticResource("BlueLighter");
            stackFilter.Padding = new Thickness(16);
            stackFilter.Margin = new Thickness(0);
            stackFilter.Spacing = 0;
            stackFilter.SetBinding(VisualElement.IsVisibleProperty, "FilterEntryVisible");

            iconedEntry.SetBinding(IconedEntry.TitleProperty, Translate("CaptionFertigungsauftrag"));
            iconedEntry.SetValue(IconedEntry.LeftIconCodeProperty, "\uF206");
            iconedEntry.SetBinding(IconedEntry.TextProperty, "FilterString");
            iconedEntry.SetValue(IconedEntry.HasFrameProperty, true);
            iconedEntry.MainFrameBorderColor = (Color)StaticResource("Blue");
            iconedEntry.ActiveBorderColor = (Color)StaticResource("BlueDarkest");
            iconedEntry.FrameBackgroundColor = (Color)StaticResource("White");
            iconedEntry.SetBinding(IconedEntry.TextChangedCommandProperty, "FilterCommand");
            iconedEntry.SetBinding(IconedEntry.SubmitCommandProperty, "AddSeriennummerCommand");
            stackFilter.Children.Add(iconedEntry);
            stackContent.Children.Add(stackFilter);

            // List
            list.HasUnevenRows = true;
            list.SeparatorVisibility = SeparatorVisibility.None;
            list.ItemTemplate = (DataTemplate)StaticResource("PpsZeitBatchTemplateSelector");
            list.SetBinding(ItemsView<Cell>.ItemsSourceProperty, "ListSource");
            list.SetBinding(ListView.SelectedItemProperty, new Binding("SelectedObject", BindingMode.TwoWay));
            itemTappedBehavior.SetValue(EventToCommandBehavior.EventNameProperty, "ItemTapped");
            itemTappedBehavior.SetBinding(EventToCommandBehavior.CommandProperty, "ItemSelectedCommand");
            list.Behaviors.Add(itemTappedBehavior);
            stackContent.Children.Add(list);

            // Confirm
            stackEntry.Spacing = 0;
            stackEntry.Padding = new Thickness(0);
            stackEntry.Margin = new Thickness(0);

            stackConfirm.HorizontalOptions = LayoutOptions.FillAndExpand;
            stackConfirm.VerticalOptions = LayoutOptions.End;
            stackConfirm.BackgroundColor = (Color)StaticResource("BlueDarkest");
            stackConfirm.Margin = new Thickness(0);
            stackConfirm.Padding = new Thickness(0);
            stackConfirm.Spacing = 2;
            stackConfirm.HeightRequest = 48;

            stackConfirmButton.VerticalOptions = LayoutOptions.Center;
            stackConfirmButton.Orientation = StackOrientation.Horizontal;
            stackConfirmButton.Padding = new Thickness(16, 12);

            iconButton.BackgroundColor = (Color)StaticResource("BlueDarkest");
            iconButton.SetBinding(IconButton.TextColorProperty, "SubmitColor");
            iconButton.SetValue(IconButton.IconCodeProperty, "\uE86C");
            iconButton.SetBinding(IconButton.TextProperty, Translate("CaptionConfirm"));
            iconButton.SetValue(IconButton.IconSizeProperty, 28);
            iconButton.SetValue(IconButton.FontSizeProperty, 20);
            iconButton.SetBinding(View.HorizontalOptionsProperty, "MdeUserHandMode");
            iconButton.VerticalOptions = LayoutOptions.Center;
            iconButton.SetBinding(IconButton.CommandProperty, "SubmitCommand");

            stackConfirmButton.Children.Add(iconButton);
            stackConfirm.Children.Add(stackConfirmButton);
            stackEntry.Children.Add(stackConfirm);
            stackContent.Children.Add(stackEntry);

            Content = stackContent;
        }
    }
}
