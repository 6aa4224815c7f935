/*
 * Builds the colli capture page entirely in code: a two-line title view, a barcode entry that
 * submits scanned input, a colli list whose item template is loaded through ColliTemplateLoader,
 * and a footer with a progress bar and two hand-mode rows. The page creates its own
 * ErfassungColliListViewModel as BindingContext, so every path-based binding resolves against it.
 * The static helpers read application-level color resources and build translation bindings, so
 * Application.Current and its resources must exist before the constructor runs. Each footer row
 * gets its own rest frame and submit button, placed in mirrored order.
 */
using System;
using belnetor.Mde.Next.Behaviors;
using belnetor.Mde.Next.Controls;
using belnetor.Mde.Next.ViewModels;
using Xamarin.CommunityToolkit.Extensions;
using Xamarin.Forms;
using Xamarin.Forms.Internals;
using Xamarin.Forms.Xaml;

namespace belnetor.Mde.Next.Views
{
    public partial class ErfassungColliPage : ContentPage
    {
        public ErfassungColliPage()
        {
            // The page's own InitializeComponent below builds the whole visual tree, so the
            // constructor does nothing else.
            InitializeComponent();
        }

        /// <summary>
        /// Builds the page in code. The two named controls are registered in the name scope so
        /// FindByName and StyleId still resolve them.
        /// </summary>
        private void InitializeComponent()
        {
            BarcodeInput = new IconedEntry();
            list = new ListView(ListViewCachingStrategy.RecycleElement);

            var nameScope = NameScope.GetNameScope(this) ?? new NameScope();
            NameScope.SetNameScope(this, nameScope);
            nameScope.RegisterName("BarcodeInput", BarcodeInput);
            if (BarcodeInput.StyleId == null) BarcodeInput.StyleId = "BarcodeInput";
            nameScope.RegisterName("list", list);
            if (list.StyleId == null) list.StyleId = "list";

            var resources = new ResourceDictionary();
            var collieTemplate = new DataTemplate();
            var templateLoader = new ColliTemplateLoader
            {
                parentValues = new object[] { collieTemplate, resources, this },
                root = this
            };
            ((IDataTemplate)collieTemplate).LoadTemplate = templateLoader.LoadDataTemplate;
            resources.Add("Collies", collieTemplate);
            Resources = resources;

            // Title view
            var titleGrid = new Grid { RowSpacing = 0 };
            titleGrid.RowDefinitions.Add(new RowDefinition { Height = new GridLength(25) });
            titleGrid.RowDefinitions.Add(new RowDefinition { Height = new GridLength(18) });
            titleGrid.ColumnDefinitions.Add(new ColumnDefinition());
            titleGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(50) });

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
            titleGrid.Children.Add(titleLabel);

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
            titleGrid.Children.Add(subtitleLabel);

            var titleLayout = new StackLayout { Padding = new Thickness(0, 5) };
            titleLayout.Children.Add(titleGrid);
            NavigationPage.SetTitleView(this, titleLayout);

            BindingContext = new ErfassungColliListViewModel();

            // Barcode input
            var inputLayout = new StackLayout
            {
                HeightRequest = 52,
                BackgroundColor = ResourceColor("BlueLighter"),
                Padding = new Thickness(16),
                Margin = new Thickness(0),
                Spacing = 0
            };
            BarcodeInput.SetBinding(IconedEntry.TitleProperty, Translate("Colli"));
            BarcodeInput.SetValue(IconedEntry.LeftIconCodeProperty, "\uF206");
            BarcodeInput.SetBinding(IconedEntry.TextProperty, "UserInput");
            BarcodeInput.SetValue(IconedEntry.HasFrameProperty, true);
            BarcodeInput.MainFrameBorderColor = ResourceColor("Blue");
            BarcodeInput.ActiveBorderColor = ResourceColor("BlueDarkest");
            BarcodeInput.FrameBackgroundColor = ResourceColor("White");
            BarcodeInput.SetBinding(IconedEntry.SubmitCommandProperty, "SubmitUserInputCommand");
            inputLayout.Children.Add(BarcodeInput);

            // Colli list
            list.HasUnevenRows = true;
            list.SeparatorVisibility = SeparatorVisibility.None;
            list.ItemTemplate = collieTemplate;
            list.SetBinding(ListView.ItemsSourceProperty, "Collies");
            list.SetBinding(ListView.SelectedItemProperty, "SelectedObject", BindingMode.TwoWay);
            var itemTappedBehavior = new EventToCommandBehavior();
            itemTappedBehavior.SetValue(EventToCommandBehavior.EventNameProperty, "ItemTapped");
            itemTappedBehavior.SetBinding(EventToCommandBehavior.CommandProperty, "ItemSelectedCommand");
            list.Behaviors.Add(itemTappedBehavior);

            // Footer
            var footerBar = new StackLayout
            {
                HorizontalOptions = LayoutOptions.FillAndExpand,
                VerticalOptions = LayoutOptions.End,
                BackgroundColor = ResourceColor("BlueDarkest"),
                Margin = new Thickness(0),
                Padding = new Thickness(0),
                Spacing = 2,
                HeightRequest = 48
            };

            var progressBar = new ProgressBar
            {
                ProgressColor = ResourceColor("Success"),
                HeightRequest = 5
            };
            progressBar.SetBinding(ProgressBar.ProgressProperty, "Progress");
            footerBar.Children.Add(progressBar);

            var rightHandRow = CreateHandModeRow("MdeUserHandModeRight");
            rightHandRow.Children.Add(CreateRestFrame(LayoutOptions.StartAndExpand));
            rightHandRow.Children.Add(CreateSubmitButton(LayoutOptions.EndAndExpand));
            footerBar.Children.Add(rightHandRow);

            var leftHandRow = CreateHandModeRow("MdeUserHandModeLeft");
            leftHandRow.Children.Add(CreateSubmitButton(LayoutOptions.StartAndExpand));
            leftHandRow.Children.Add(CreateRestFrame(LayoutOptions.EndAndExpand));
            footerBar.Children.Add(leftHandRow);

            var footerLayout = new StackLayout
            {
                Spacing = 0,
                Padding = new Thickness(0),
                Margin = new Thickness(0)
            };
            footerLayout.Children.Add(footerBar);

            var mainLayout = new StackLayout
            {
                Spacing = 0,
                Padding = new Thickness(0),
                Margin = new Thickness(0)
            };
            mainLayout.Children.Add(inputLayout);
            mainLayout.Children.Add(list);
            mainLayout.Children.Add(footerLayout);

            Content = mainLayout;
        }

        private static Color ResourceColor(string key)
        {
            // Application.Current must be set. A missing key or a non-Color value throws here
            // rather than falling back to a default.
            return (Color)Application.Current.Resources[key];
        }

        private static BindingBase Translate(string text)
        {
            // ProvideValue gets a null service provider, so the extension receives no target
            // object or property.
            return ((IMarkupExtension<BindingBase>)new TranslateExtension { Text = text }).ProvideValue(null);
        }

        /// <summary>
        /// Both hand-mode rows are always built. Only this binding decides which one is shown, so
        /// if both paths are true, both rows appear.
        /// </summary>
        private static StackLayout CreateHandModeRow(string visibilityPath)
        {
            // The horizontal padding of 16 lines the footer contents up with the 16-unit padding
            // around the barcode input.
            var row = new StackLayout
            {
                VerticalOptions = LayoutOptions.Center,
                Orientation = StackOrientation.Horizontal,
                Padding = new Thickness(16, 1)
            };
            row.SetBinding(VisualElement.IsVisibleProperty, visibilityPath);
            return row;
        }

        /// <summary>
        /// This is called once per row because an element can have only one parent. Sharing a
        /// single frame between the rows would move it rather than show it twice.
        /// </summary>
        private static Frame CreateRestFrame(LayoutOptions horizontalOptions)
        {
            var captionLabel = new Label
            {
                FontSize = 10,
                VerticalOptions = LayoutOptions.Center,
                Margin = new Thickness(0, 7, 0, 0),
                Padding = new Thickness(0)
            };
            // The caption text comes from a translation binding rather than a fixed string.
            captionLabel.SetBinding(Label.TextProperty, Translate("CaptionRest"));

            var quantityLabel = new Label
            {
                FontSize = 18,
                FontAttributes = FontAttributes.Bold,
                VerticalOptions = LayoutOptions.Center,
                Margin = new Thickness(0),
                Padding = new Thickness(0)
            };
            // The quantity shown is the view model's RestMenge, formatted by the binding's default
            // conversion.
            quantityLabel.SetBinding(Label.TextProperty, "RestMenge");

            var content = new StackLayout
            {
                Orientation = StackOrientation.Horizontal,
                VerticalOptions = LayoutOptions.Center,
                HorizontalOptions = LayoutOptions.Center,
                Padding = new Thickness(0),
                Margin = new Thickness(0)
            };
            content.Children.Add(captionLabel);
            // The caption comes before the quantity, so it reads as a label followed by its value.
            content.Children.Add(quantityLabel);

            // The horizontal options come from the caller. The right-hand row passes
            // StartAndExpand so the frame sits left of the button, and the left-hand row passes
            // EndAndExpand so it sits to the right.
            var frame = new Frame
            {
                CornerRadius = 12f,
                Padding = new Thickness(7, 0),
                Margin = new Thickness(0),
                HeightRequest = 30,
                HorizontalOptions = horizontalOptions,
                VerticalOptions = LayoutOptions.Center,
                Content = content
            };
            // The frame color follows the view model's RestColor value instead of a fixed resource
            // color.
            frame.SetBinding(VisualElement.BackgroundColorProperty, "RestColor");
            // This is separate from the row's visibility, so a visible row can still hide the
            // remaining-quantity frame.
            frame.SetBinding(VisualElement.IsVisibleProperty, "RestMengeVisible");
            return frame;
        }

        /// <summary>
        /// This is built per row for the same single-parent reason as the rest frame.
        /// </summary>
        private static IconButton CreateSubmitButton(LayoutOptions horizontalOptions)
        {
            // The background uses the same BlueDarkest resource as the footer bar, so the button
            // has no separate fill of its own.
            var button = new IconButton
            {
                BackgroundColor = ResourceColor("BlueDarkest"),
                HorizontalOptions = horizontalOptions,
                VerticalOptions = LayoutOptions.Center
            };
            // Only the text color is bound. The background stays fixed.
            button.SetBinding(IconButton.TextColorProperty, "SubmitColor");
            button.SetValue(IconButton.IconCodeProperty, "\uE86C");
            button.SetBinding(IconButton.TextProperty, Translate("CaptionConfirm"));
            button.SetValue(IconButton.IconSizeProperty, 28);
            button.SetValue(IconButton.FontSizeProperty, 20);
            // This runs SubmitCommand, a different command from the SubmitUserInputCommand that
            // the barcode entry runs on return.
            button.SetBinding(IconButton.CommandProperty, "SubmitCommand");
            return button;
        }
    }
}
