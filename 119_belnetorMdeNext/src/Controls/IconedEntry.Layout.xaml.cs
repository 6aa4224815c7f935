/*
 * Builds this control's layout in code, binding child properties to the control's own properties.
 */
using belnetor.Mde.Next.Behaviors;
using Xamarin.Forms;
using Xamarin.Forms.Internals;
using Xamarin.Forms.Xaml;

namespace belnetor.Mde.Next.Controls
{
    public partial class IconedEntry : ContentView
    {
        /// <summary>
        /// Each registered element without a StyleId takes its registered name as StyleId.
        /// </summary>
        private void InitializeComponent()
        {
            var controlStackLayout = new StackLayout();
            var mainFrame = new Frame();
            var subFrame = new Frame();
            var iconStack = new StackLayout();
            var leftIcon = new Label();
            var iconWrapper = new Grid();
            var entryStack = new Grid();
            var iconWrapperTapGesture = new TapGestureRecognizer();
            var entry = new MdeEntry();
            var completedBehavior = new EventToCommandBehavior();
            var unfocusedBehavior = new EventToCommandBehavior();
            var textChangedBehavior = new EventToCommandBehavior();
            var titleLabel = new Label();
            var rightBadge = new Frame();
            var badgeContentStack = new StackLayout();
            var badgeTitleStack = new StackLayout();
            var rightBadgeLabel = new Label();
            var badgeNumberStack = new StackLayout();
            var rightBadgeNumberLabel = new Label();
            var rightIcon = new Label();
            var rightIconTapGesture = new TapGestureRecognizer();
            var validationLabel = new Label();

            var nameScope = NameScope.GetNameScope(this) ?? new NameScope();
            NameScope.SetNameScope(this, nameScope);
            void Register(string name, Element element)
            {
                nameScope.RegisterName(name, element);
                if (element.StyleId == null)
                    element.StyleId = name;
            }
            Register("this", this);
            Register("controlStack", controlStackLayout);
            Register("MainFrame", mainFrame);
            Register("SubFrame", subFrame);
            Register("iconLeft", leftIcon);
            Register("entryElement", entry);
            Register("labelTitle", titleLabel);
            Register("iconRight", rightIcon);
            Register("validationMessage", validationLabel);

            @this = this;
            controlStack = controlStackLayout;
            MainFrame = mainFrame;
            SubFrame = subFrame;
            iconLeft = leftIcon;
            entryElement = entry;
            labelTitle = titleLabel;
            iconRight = rightIcon;
            validationMessage = validationLabel;

            controlStackLayout.Spacing = 4d;

            mainFrame.SetBinding(Frame.BorderColorProperty, new Binding("MainFrameBorderColor", source: this));
            mainFrame.SetBinding(VisualElement.BackgroundColorProperty, new Binding("FrameBackgroundColor", source: this));
            mainFrame.CornerRadius = 4f;
            mainFrame.HasShadow = false;
            mainFrame.Padding = new Thickness(0d);
            mainFrame.HeightRequest = 48d;
            mainFrame.MinimumHeightRequest = 48d;
            mainFrame.Margin = new Thickness(2d);

            subFrame.SetBinding(VisualElement.BackgroundColorProperty, new Binding("FrameBackgroundColor", source: this));
            subFrame.VerticalOptions = LayoutOptions.EndAndExpand;
            subFrame.Padding = new Thickness(0d);
            subFrame.SetBinding(Frame.BorderColorProperty, new Binding("SubFrameBorderColor", source: this));
            subFrame.CornerRadius = 4f;
            subFrame.HasShadow = false;
            subFrame.MinimumHeightRequest = 48d;
            subFrame.HeightRequest = 48d;
            subFrame.Margin = new Thickness(1d);

            iconStack.Orientation = StackOrientation.Horizontal;
            iconStack.Padding = new Thickness(10d, 6d);

            leftIcon.SetBinding(Label.TextProperty, new Binding("LeftIconCode", source: this));
            leftIcon.SetBinding(VisualElement.RotationProperty, new Binding("LeftIconRotation", source: this));
            leftIcon.FontSize = 24d;
            leftIcon.TextColor = (Color)Application.Current.Resources["NormalTextColor"];
            leftIcon.FontFamily = "MaterialIcons";
            leftIcon.SetBinding(VisualElement.IsVisibleProperty, new Binding("LeftIconVisible", source: this));
            leftIcon.VerticalOptions = LayoutOptions.Center;
            leftIcon.Padding = new Thickness(0d);
            leftIcon.HorizontalOptions = LayoutOptions.Start;
            leftIcon.BackgroundColor = Color.Transparent;
            iconStack.Children.Add(leftIcon);

            iconWrapper.Padding = new Thickness(0d);
            iconWrapper.HorizontalOptions = LayoutOptions.FillAndExpand;
            iconWrapper.VerticalOptions = LayoutOptions.FillAndExpand;

            Grid.SetColumn(entryStack, 0);
            entryStack.Padding = new Thickness(0d);
            entryStack.Margin = new Thickness(0d);
            iconWrapperTapGesture.Tapped += Handle_Tapped;
            entryStack.GestureRecognizers.Add(iconWrapperTapGesture);

            Grid.SetColumn(entry, 0);
            entry.SetBinding(Entry.TextProperty, new Binding("Text", source: this));
            entry.SetBinding(Entry.ReturnTypeProperty, new Binding("ReturnType", source: this));
            entry.SetBinding(Entry.IsPasswordProperty, new Binding("IsPassword", source: this));
            entry.SetBinding(InputView.KeyboardProperty, new Binding("Keyboard", source: this));
            entry.SetBinding(MdeEntry.IsNummericProperty, new Binding("IsNummeric", source: this));
            entry.TextColor = (Color)Application.Current.Resources["NormalTextColor"];
            entry.FontSize = 16d;
            entry.IsSpellCheckEnabled = false;
            entry.BackgroundColor = Color.Transparent;
            entry.Unfocused += Handle_Unfocused;
            entry.Focused += Handle_Focused;
            entry.TextChanged += entryElement_TextChanged;
            entry.VerticalOptions = LayoutOptions.End;
            entry.VerticalTextAlignment = TextAlignment.End;
            entry.Margin = Device.RuntimePlatform == Device.Android
                ? new Thickness(0d, 0d, 0d, -8d)
                : new Thickness(0d);

            completedBehavior.SetValue(EventToCommandBehavior.EventNameProperty, "Completed");
            completedBehavior.SetBinding(EventToCommandBehavior.CommandProperty, new Binding("SubmitWraperCommand", source: this));
            entry.Behaviors.Add(completedBehavior);

            unfocusedBehavior.SetValue(EventToCommandBehavior.EventNameProperty, "Unfocused");
            unfocusedBehavior.SetBinding(EventToCommandBehavior.CommandProperty, new Binding("UnfocusedCommand", source: this));
            entry.Behaviors.Add(unfocusedBehavior);

            textChangedBehavior.SetValue(EventToCommandBehavior.EventNameProperty, "TextChanged");
            textChangedBehavior.SetBinding(EventToCommandBehavior.CommandProperty, new Binding("TextChangedCommand", source: this));
            entry.Behaviors.Add(textChangedBehavior);

            entryStack.Children.Add(entry);

            Grid.SetColumn(titleLabel, 0);
            titleLabel.BackgroundColor = Color.Transparent;
            titleLabel.SetBinding(Label.TextProperty, new Binding("Title", source: this));
            titleLabel.TextColor = (Color)Application.Current.Resources["Interactive"];
            titleLabel.FontSize = 16d;
            titleLabel.VerticalOptions = LayoutOptions.Center;
            titleLabel.Margin = new Thickness(0d);
            entryStack.Children.Add(titleLabel);

            iconWrapper.Children.Add(entryStack);
            iconStack.Children.Add(iconWrapper);

            rightBadge.SetBinding(VisualElement.IsVisibleProperty, new Binding("RightBadgeVisible", source: this));
            rightBadge.CornerRadius = 15f;
            rightBadge.SetBinding(VisualElement.BackgroundColorProperty, new Binding("RightBadgeColor", source: this));
            rightBadge.Padding = new Thickness(7d, 0d);
            rightBadge.Margin = new Thickness(0d);
            rightBadge.HeightRequest = 35d;
            rightBadge.WidthRequest = 100d;
            rightBadge.HorizontalOptions = LayoutOptions.EndAndExpand;

            badgeContentStack.Orientation = StackOrientation.Vertical;
            badgeContentStack.VerticalOptions = LayoutOptions.FillAndExpand;
            badgeContentStack.Padding = new Thickness(0d);
            badgeContentStack.Margin = new Thickness(0d);
            badgeContentStack.Spacing = 0d;

            badgeTitleStack.HorizontalOptions = LayoutOptions.CenterAndExpand;
            badgeTitleStack.Margin = new Thickness(0d);
            rightBadgeLabel.SetBinding(Label.TextProperty, new Binding("RightBadgeTitle", source: this));
            rightBadgeLabel.FontSize = 12d;
            badgeTitleStack.Children.Add(rightBadgeLabel);
            badgeContentStack.Children.Add(badgeTitleStack);

            badgeNumberStack.HorizontalOptions = LayoutOptions.CenterAndExpand;
            badgeNumberStack.Margin = new Thickness(0d, -6d);
            rightBadgeNumberLabel.SetBinding(Label.TextProperty, new Binding("RightBadgeText", source: this));
            rightBadgeNumberLabel.FontSize = 20d;
            rightBadgeNumberLabel.FontAttributes = FontAttributes.Bold;
            badgeNumberStack.Children.Add(rightBadgeNumberLabel);
            badgeContentStack.Children.Add(badgeNumberStack);

            rightBadge.Content = badgeContentStack;
            iconStack.Children.Add(rightBadge);

            rightIcon.SetBinding(Label.TextProperty, new Binding("RightIconCode", source: this));
            rightIcon.SetBinding(VisualElement.RotationProperty, new Binding("RightIconRotation", source: this));
            rightIcon.FontSize = 24d;
            rightIcon.TextColor = (Color)Application.Current.Resources["NormalTextColor"];
            rightIcon.FontFamily = "MaterialIcons";
            rightIcon.VerticalOptions = LayoutOptions.Center;
            rightIcon.Padding = new Thickness(0d);
            rightIcon.HorizontalOptions = LayoutOptions.End;
            rightIcon.SetBinding(VisualElement.IsVisibleProperty, new Binding("RightIconVisible", source: this));
            rightIconTapGesture.SetBinding(TapGestureRecognizer.CommandProperty, new Binding("RightIconTappedCommand", source: this));
            rightIcon.GestureRecognizers.Add(rightIconTapGesture);
            iconStack.Children.Add(rightIcon);

            subFrame.Content = iconStack;
            mainFrame.Content = subFrame;
            controlStackLayout.Children.Add(mainFrame);

            validationLabel.SetBinding(VisualElement.IsVisibleProperty, new Binding("HasError", source: this));
            validationLabel.SetBinding(Label.TextProperty, new Binding("ErrorMessage", source: this));
            validationLabel.FontSize = 12d;
            validationLabel.SetBinding(Label.TextColorProperty, new Binding("ErrorBorderColor", source: this));
            controlStackLayout.Children.Add(validationLabel);

            Content = controlStackLayout;
        }
    }
}
