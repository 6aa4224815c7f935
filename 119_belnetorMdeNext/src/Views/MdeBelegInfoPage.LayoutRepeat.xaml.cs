/*
 * Builds the page in code: a title view bound to Title and Subtitle, a header whose rows hide when
 * their bound value is null or empty, and a Positionen list whose rows the template selector
 * picks.
 */
namespace belnetor.Mde.Next.Views
{
    using Microsoft.Extensions.DependencyInjection;
    using Microsoft.Extensions.Logging;
    using MvvmHelpers;
    using MvvmHelpers.Commands;
    using Xamarin.CommunityToolkit.Converters;
    using Xamarin.CommunityToolkit.Extensions;
    using Xamarin.CommunityToolkit.ObjectModel;
    using Xamarin.Essentials;
    using Xamarin.Forms;
    using Xamarin.Forms.Xaml;
    using belnetor.Mde.Next.ViewModels;
    using belnetor.Mde.Next.Data;
    using belnetor.Mde.Next.Resources;

    public partial class MdeBelegInfoPage : ContentPage
    {
        /// <summary>
        /// Stays null until InitializeComponent assigns it.
        /// </summary>
        private ListView list;

        /// <summary>
        /// Replaces the page's Resources with a new dictionary, dropping earlier entries; colours
        /// come only from application resources, whose indexer throws on a missing key.
        /// </summary>
        private void InitializeComponent()
        {
            Color StaticColor(string key) => (Color)Application.Current.Resources[key];
            BindingBase Translate(string key) =>
                ((IMarkupExtension<BindingBase>)new TranslateExtension { Text = key }).ProvideValue(null);

            var isNotNullOrEmptyConverter = new IsNotNullOrEmptyConverter();
            var onlineProduktionHeaderPosition = new DataTemplate(LoadOnlineProduktionHeaderPositionTemplate);
            var kommStartPosition = new DataTemplate(LoadKommStartPositionTemplate);
            var kommEndePosition = new DataTemplate(LoadKommEndePositionTemplate);
            var verbundPosition = new DataTemplate(LoadVerbundPositionTemplate);
            var verbundEndePosition = new DataTemplate(LoadVerbundEndePositionTemplate);
            var standardPosition = new DataTemplate(LoadStandardPositionTemplate);
            var inventurLeerLagerplatzPosition = new DataTemplate(LoadInventurLeerLagerplatzPositionTemplate);

            var templateSelector = new BelegPositionInfoTemplateSelector
            {
                StandardPositionTemplate = standardPosition,
                KommisionierungStartTemplate = kommStartPosition,
                KommisionierungEndeTemplate = kommEndePosition,
                VerbundEndeTemplate = verbundEndePosition,
                VerbundPositionTemplate = verbundPosition,
                InventurLerrLagerplatzTemplate = inventurLeerLagerplatzPosition,
                OnlineProduktionHeaderTemplate = onlineProduktionHeaderPosition,
            };

            Resources = new ResourceDictionary
            {
                { "IsNotNullOrEmptyConverter", isNotNullOrEmptyConverter },
                { "OnlineProduktionHeaderPosition", onlineProduktionHeaderPosition },
                { "KommStartPosition", kommStartPosition },
                { "KommEndePosition", kommEndePosition },
                { "VerbundPosition", verbundPosition },
                { "VerbundEndePosition", verbundEndePosition },
                { "StandardPosition", standardPosition },
                { "InventurLeerLagerplatzPosition", inventurLeerLagerplatzPosition },
                { "BelegPositionInfoTemplateSelector", templateSelector },
            };

            // Title view
            var titleGrid = new Grid { RowSpacing = 0 };
            titleGrid.RowDefinitions.Add(new RowDefinition { Height = 25 });
            titleGrid.RowDefinitions.Add(new RowDefinition { Height = 18 });
            titleGrid.ColumnDefinitions.Add(new ColumnDefinition());
            titleGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = 50 });

            var titleLabel = new Label
            {
                TextColor = Color.White,
                FontSize = 16,
                Padding = 0,
                Margin = 0,
                LineBreakMode = LineBreakMode.TailTruncation,
            };
            titleLabel.SetBinding(Label.TextProperty, "Title");
            titleGrid.Children.Add(titleLabel, 0, 0);

            var subtitleLabel = new Label
            {
                TextColor = Color.White,
                FontSize = 14,
                Padding = 0,
                Margin = 0,
                LineBreakMode = LineBreakMode.TailTruncation,
            };
            subtitleLabel.SetBinding(Label.TextProperty, "Subtitle");
            titleGrid.Children.Add(subtitleLabel, 0, 1);

            var titleLayout = new StackLayout { Padding = new Thickness(0, 5) };
            titleLayout.Children.Add(titleGrid);
            NavigationPage.SetTitleView(this, titleLayout);

            // Header
            var header = new StackLayout
            {
                BackgroundColor = StaticColor("BlueLighter"),
                Margin = 0,
                Padding = new Thickness(16, 5),
                Spacing = 0,
            };

            var statusLayout = new StackLayout { Orientation = StackOrientation.Horizontal };
            var statusIconLabel = new Label
            {
                FontSize = 24,
                FontFamily = "MaterialIcons",
                Margin = new Thickness(0, 3),
                HorizontalOptions = LayoutOptions.Start,
            };
            statusIconLabel.SetBinding(Label.TextProperty, "StatusIcon");
            statusIconLabel.SetBinding(Label.TextColorProperty, "StatusIconColor");
            statusLayout.Children.Add(statusIconLabel);

            var belegartLabel = new Label
            {
                FontSize = 18,
                FontAttributes = FontAttributes.Bold,
                TextColor = StaticColor("BlueDarkest"),
                LineBreakMode = LineBreakMode.TailTruncation,
                Margin = new Thickness(0, 3),
                HorizontalOptions = LayoutOptions.StartAndExpand,
            };
            belegartLabel.SetBinding(Label.TextProperty, "MdeBeleg.MdeBelegart");
            statusLayout.Children.Add(belegartLabel);
            header.Children.Add(statusLayout);

            var empfaengerLayout = new StackLayout { Orientation = StackOrientation.Horizontal };
            empfaengerLayout.SetBinding(IsVisibleProperty, new Binding("EmpfaengerShow", converter: isNotNullOrEmptyConverter));
            var empfaengerLabel = new Label
            {
                TextColor = StaticColor("BlueDarkest"),
                FontSize = 16,
                Margin = new Thickness(0, 3),
                HorizontalOptions = LayoutOptions.Start,
            };
            empfaengerLabel.SetBinding(Label.TextProperty, "EmpfaengerShow");
            empfaengerLayout.Children.Add(empfaengerLabel);
            header.Children.Add(empfaengerLayout);

            var referenzLayout = new StackLayout { Orientation = StackOrientation.Horizontal };
            referenzLayout.SetBinding(IsVisibleProperty, new Binding("MdeBeleg.Referenznummer", converter: isNotNullOrEmptyConverter));
            var referenzCaptionLabel = new Label
            {
                TextColor = StaticColor("BlueDarkest"),
                FontSize = 16,
                Margin = new Thickness(0, 3),
                HorizontalOptions = LayoutOptions.Start,
            };
            referenzCaptionLabel.SetBinding(Label.TextProperty, Translate("CaptionReferenznummer"));
            referenzLayout.Children.Add(referenzCaptionLabel);
            var referenzLabel = new Label
            {
                TextColor = StaticColor("BlueDarkest"),
                FontSize = 16,
                LineBreakMode = LineBreakMode.NoWrap,
                Margin = new Thickness(0, 3),
                HorizontalOptions = LayoutOptions.StartAndExpand,
            };
            referenzLabel.SetBinding(Label.TextProperty, "MdeBeleg.Referenznummer");
            referenzLayout.Children.Add(referenzLabel);
            header.Children.Add(referenzLayout);

            var belegLayout = new StackLayout { Orientation = StackOrientation.Horizontal };
            belegLayout.SetBinding(IsVisibleProperty, new Binding("MdeBeleg.BelegnummerELBELOR", converter: isNotNullOrEmptyConverter));
            var belegCaptionLabel = new Label
            {
                TextColor = StaticColor("BlueDarkest"),
                FontSize = 16,
                Margin = new Thickness(0, 3),
                HorizontalOptions = LayoutOptions.Start,
            };
            belegCaptionLabel.SetBinding(Label.TextProperty, Translate("CaptionBeleg"));
            belegLayout.Children.Add(belegCaptionLabel);
            var belegLabel = new Label
            {
                TextColor = StaticColor("BlueDarkest"),
                FontSize = 16,
                LineBreakMode = LineBreakMode.NoWrap,
                Margin = new Thickness(0, 3),
                HorizontalOptions = LayoutOptions.StartAndExpand,
            };
            belegLabel.SetBinding(Label.TextProperty, "MdeBeleg.BelegnummerELBELOR");
            belegLayout.Children.Add(belegLabel);
            header.Children.Add(belegLayout);

            var messageCaptionLayout = new StackLayout
            {
                Padding = new Thickness(0, 10, 0, 0),
                Orientation = StackOrientation.Horizontal,
            };
            messageCaptionLayout.SetBinding(IsVisibleProperty, "ShowMessage");
            var messageCaptionLabel = new Label
            {
                TextColor = StaticColor("BlueDarkest"),
                FontSize = 16,
                FontAttributes = FontAttributes.Bold,
                Margin = new Thickness(0, 3),
                HorizontalOptions = LayoutOptions.StartAndExpand,
            };
            messageCaptionLabel.SetBinding(Label.TextProperty, Translate("CaptionErrorWarning"));
            messageCaptionLayout.Children.Add(messageCaptionLabel);

            var messageIconGrid = new Grid
            {
                HorizontalOptions = LayoutOptions.End,
                Padding = 0,
                Margin = 0,
                RowSpacing = 0,
            };
            messageIconGrid.RowDefinitions.Add(new RowDefinition { Height = 28 });
            messageIconGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = 40 });
            messageIconGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = 40 });

            var clearIconLabel = new Label
            {
                Text = "\uE92E",
                TextColor = StaticColor("BlueDarkest"),
                FontSize = 24,
                FontFamily = "MaterialIcons",
                HorizontalOptions = LayoutOptions.End,
            };
            clearIconLabel.SetBinding(IsVisibleProperty, "ShowClearIcon");
            var clearTap = new TapGestureRecognizer();
            clearTap.SetBinding(TapGestureRecognizer.CommandProperty, "ClearMessageCommand");
            clearIconLabel.GestureRecognizers.Add(clearTap);
            messageIconGrid.Children.Add(clearIconLabel, 0, 0);

            var showIconLabel = new Label
            {
                Text = "\uE873",
                TextColor = StaticColor("BlueDarkest"),
                FontSize = 24,
                FontFamily = "MaterialIcons",
                HorizontalOptions = LayoutOptions.End,
            };
            showIconLabel.SetBinding(IsVisibleProperty, "ShowClearIcon");
            var showTap = new TapGestureRecognizer();
            showTap.SetBinding(TapGestureRecognizer.CommandProperty, "ShowMessageCommand");
            showIconLabel.GestureRecognizers.Add(showTap);
            messageIconGrid.Children.Add(showIconLabel, 1, 0);

            messageCaptionLayout.Children.Add(messageIconGrid);
            header.Children.Add(messageCaptionLayout);

            var messageLayout = new StackLayout { Orientation = StackOrientation.Horizontal };
            messageLayout.SetBinding(IsVisibleProperty, "ShowMessage");
            var messageLabel = new Label
            {
                TextColor = StaticColor("BlueDarkest"),
                FontSize = 16,
                Margin = new Thickness(0, 3),
                LineBreakMode = LineBreakMode.WordWrap,
                HeightRequest = 76,
                HorizontalOptions = LayoutOptions.StartAndExpand,
            };
            messageLabel.SetBinding(Label.TextProperty, "Message");
            messageLayout.Children.Add(messageLabel);
            header.Children.Add(messageLayout);

            // Positions caption
            var positionenCaptionLayout = new StackLayout
            {
                HorizontalOptions = LayoutOptions.FillAndExpand,
                BackgroundColor = StaticColor("BlueLight"),
            };
            var positionenCaptionLabel = new Label
            {
                Margin = 5,
                FontSize = 18,
                FontAttributes = FontAttributes.Bold,
                TextColor = StaticColor("BlueDarkest"),
                LineBreakMode = LineBreakMode.TailTruncation,
                MinimumHeightRequest = 24,
                HorizontalOptions = LayoutOptions.StartAndExpand,
            };
            positionenCaptionLabel.SetBinding(Label.TextProperty, Translate("CaptionPositionenErfasst"));
            positionenCaptionLayout.Children.Add(positionenCaptionLabel);

            // Positions list
            list = new ListView
            {
                StyleId = "list",
                HasUnevenRows = true,
                SeparatorVisibility = SeparatorVisibility.None,
                ItemTemplate = templateSelector,
            };
            list.SetBinding(ListView.ItemsSourceProperty, "Positionen");

            var content = new StackLayout
            {
                Spacing = 0,
                Padding = 0,
                Margin = 0,
            };
            content.Children.Add(header);
            content.Children.Add(positionenCaptionLayout);
            content.Children.Add(list);

            Content = content;
        }
    }
}
