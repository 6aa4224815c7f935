/*
 * Presents a time value as a text field with a floating title that opens a hidden time picker when
 * tapped. Tapping seeds the picker with the current Time and focuses it. When the picker's Time
 * changes, the value is copied into Time and formatted into Text, and then SubmitCommand runs.
 * Each Text change moves the title label to its raised position or its placeholder position,
 * unless the entry has focus. HasError and IsReadonly recolor the frame, icons and title from
 * bindable colors and application resources, and Validate sets HasError from ValidationRules in
 * list order.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Threading.Tasks;
using System.Windows.Input;
using belnetor.Mde.Next.Data;
using Xamarin.Forms;
using Xamarin.Forms.Internals;
using Xamarin.Forms.Xaml;

namespace belnetor.Mde.Next.Controls
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class EntryTimePicker : ContentView
    {
        /// <summary>
        /// Font size of the title label while it rests inside the field as a placeholder;
        /// TransitionToPlaceholder animates or sets FontSize to this value.
        /// </summary>
        private readonly int _placeholderFontSize = 16;
        /// <summary>
        /// Smaller font size used once the title is raised; for example SizeTo shrinks the label
        /// from 16 to 12.
        /// </summary>
        private readonly int _titleFontSize = 12;
        /// <summary>
        /// Negative Y translation that lifts the title 14 units above its resting position when it
        /// becomes a title; TransitionToPlaceholder returns it to 0.
        /// </summary>
        private readonly int _topMargin = -14;
        /// <summary>
        /// Rules that Validate checks in list order against Text. The setter is private, so callers
        /// add to this list rather than replace it.
        /// </summary>
        public List<IValidationRule> ValidationRules { get; private set; } = new List<IValidationRule>();
        /// <summary>
        /// Holds the message of the first rule that failed in the latest failing Validate call. It
        /// starts as null because its bindable property has no default value.
        /// </summary>
        public string ErrorMessage
        {
            get { return (string)GetValue(ErrorMessageProperty); }
            set { SetValue(ErrorMessageProperty, value); }
        }
        /// <summary>
        /// Clears HasError first, then checks each rule in order and stops at the first failure,
        /// copying that rule's ValidationMessage. With an empty rule list HasError ends false.
        /// ErrorMessage is written only when a rule fails, so after a passing run it still holds
        /// the earlier message.
        /// </summary>
        public void Validate()
        {
            // Bindable properties run their changed callback only when the value differs, so this
            // reset recolors the control only if HasError was true.
            HasError = false;
            foreach (var validationRule in ValidationRules)
            {
                if (!validationRule.Validate(this.Text))
                {
                    HasError = true;
                    ErrorMessage = validationRule.ValidationMessage;
                    break;
                }
            }
        }
        /// <summary>
        /// When true, Handle_Tapped returns early so the picker never opens, and
        /// OnIsReadonlyChanged applies the disabled colors.
        /// </summary>
        public bool IsReadonly
        {
            get { return (bool)GetValue(IsReadonlyProperty); }
            set { SetValue(IsReadonlyProperty, value); }
        }
        public bool HasError
        {
            get { return (bool)GetValue(HasErrorProperty); }
            set { SetValue(HasErrorProperty, value); }
        }
        /// <summary>
        /// Runs whenever HasError actually changes. True paints the frame border, right icon and
        /// title with ErrorBorderColor. False restores FrameBorderColor and takes the text colors
        /// from the application resources "NormalTextColor" and "Interactive". The resource
        /// dictionary indexer throws if either key is missing.
        /// </summary>
        private static void OnHasErrorChanged(BindableObject bindable, object oldValue, object newValue)
        {
            var control = bindable as EntryTimePicker;
            if ((bool)newValue)
            {
                control.MainFrame.BorderColor = control.ErrorBorderColor;
                control.iconRight.TextColor = control.ErrorBorderColor;
                control.labelTitle.TextColor = control.ErrorBorderColor;
            }
            else
            {
                // Both colors are looked up each time this branch runs, so the current resource
                // values apply every time HasError turns false.
                var normalTextColor = (Color)Application.Current.Resources["NormalTextColor"];
                var interactiveColor = (Color)Application.Current.Resources["Interactive"];
                control.MainFrame.BorderColor = control.FrameBorderColor;
                control.iconLeft.TextColor = normalTextColor;
                control.iconRight.TextColor = normalTextColor;
                control.labelTitle.TextColor = interactiveColor;
            }
        }
        /// <summary>
        /// Runs when IsReadonly changes. True applies the "Disabled" resource color to the frame
        /// border, both icons, the entry text and the title, and makes the entry background
        /// transparent. False restores FrameBorderColor and "NormalTextColor". This handler and
        /// OnHasErrorChanged write the same elements, so whichever change happens last decides the
        /// colors; setting HasError to true after IsReadonly replaces the disabled border with
        /// ErrorBorderColor.
        /// </summary>
        private static void OnIsReadonlyChanged(BindableObject bindable, object oldValue, object newValue)
        {
            var control = bindable as EntryTimePicker;
            if ((bool)newValue == true)
            {
                var disabledColor = (Color)Application.Current.Resources["Disabled"];
                control.MainFrame.BorderColor = disabledColor;
                control.iconLeft.TextColor = disabledColor;
                control.iconLeft.TextColor = disabledColor;
                control.entryElement.BackgroundColor = Color.Transparent;
                control.entryElement.TextColor = disabledColor;
                control.labelTitle.TextColor = disabledColor;
                control.iconRight.TextColor = disabledColor;
            }
            else
            {
                var normalTextColor = (Color)Application.Current.Resources["NormalTextColor"];
                control.MainFrame.BorderColor = control.FrameBorderColor;
                control.iconLeft.TextColor = normalTextColor;
                control.iconLeft.TextColor = normalTextColor;
                control.entryElement.TextColor = normalTextColor;
                control.labelTitle.TextColor = normalTextColor;
                control.iconRight.TextColor = normalTextColor;
            }
        }
        /// <summary>
        /// InitializeComponent creates the XAML-named elements (MainFrame, entryElement,
        /// labelTitle, iconLeft, iconRight, timePicker) that the handlers below use.
        /// </summary>
        public EntryTimePicker()
        {
            InitializeComponent();
            var isEnabled = IsEnabled;
            IsEnabled = isEnabled;
        }
        /// <summary>
        /// Fires for any change to Time, including binding updates that call SetValue directly and
        /// bypass the CLR setter, so Text follows Time from either source. Setting Text here in
        /// turn triggers the title transition.
        /// </summary>
        private static void TimeChanged(BindableObject bindable, object oldValue, object newValue)
        {
            var control = bindable as EntryTimePicker;            
            control.Text = TimespanExtensions.ToReadableString((TimeSpan?)newValue);            
        }
        /// <summary>
        /// Runs when Text changes. While the entry has focus the title is left where it is.
        /// Otherwise non-empty text raises the title, and empty or null text drops it back to
        /// placeholder size, both without animation. For example, Text set to "" puts the title at
        /// X 5, Y 0 with size 16.
        /// </summary>
        private static async void HandleBindingPropertyChangedDelegate(BindableObject bindable, object oldValue, object newValue)
        {          
            var control = bindable as EntryTimePicker;
            if (!control.entryElement.IsFocused )
            {                
                if (!string.IsNullOrEmpty((string)newValue  ))
                {
                    await control.TransitionToTitle(false);
                }
                else
                {
                    await control.TransitionToPlaceholder(false);
                }
            }
        }

        /// <summary>
        /// Two-way string shown by the entry. The changed callback does not run for the default
        /// empty value, only when Text later changes.
        /// </summary>
        public static readonly BindableProperty TextProperty =
           BindableProperty.Create(propertyName: "Text",
           returnType: typeof(string),
           declaringType: typeof(EntryTimePicker),
           defaultValue: string.Empty,
           defaultBindingMode: BindingMode.TwoWay,
           propertyChanged: HandleBindingPropertyChangedDelegate);
        /// <summary>
        /// Nullable so that "no time chosen" is distinct from midnight; two-way so that a bound
        /// source receives times picked in the dialog.
        /// </summary>
        public static readonly BindableProperty TimeProperty =
        BindableProperty.Create(propertyName: "Time",
            returnType: typeof(TimeSpan?),
            declaringType: typeof(EntryTimePicker),
            defaultValue: null,
            defaultBindingMode: BindingMode.TwoWay,
            propertyChanged: TimeChanged);
        public static readonly BindableProperty TitleProperty =
          BindableProperty.Create(propertyName: "Title",
          returnType: typeof(string),
          declaringType: typeof(EntryTimePicker),
          defaultValue: string.Empty, defaultBindingMode: BindingMode.TwoWay);
        public static readonly BindableProperty LeftIconCodeProperty =
          BindableProperty.Create(propertyName: "LeftIconCode",
          returnType: typeof(string),
          declaringType: typeof(EntryTimePicker),
          defaultValue: string.Empty, defaultBindingMode: BindingMode.OneWay);
        public static readonly BindableProperty RightIconCodeProperty =
         BindableProperty.Create(propertyName: "RightIconCode",
         returnType: typeof(string),
         declaringType: typeof(EntryTimePicker),
         defaultValue: string.Empty, defaultBindingMode: BindingMode.OneWay);
        public static readonly BindableProperty RightIconVisibleProperty =
         BindableProperty.Create(propertyName: "RightIconVisible",
         returnType: typeof(bool),
         declaringType: typeof(EntryTimePicker),
         defaultValue: false, defaultBindingMode: BindingMode.OneWay);
        public static readonly BindableProperty ReturnTypeProperty =
         BindableProperty.Create(propertyName: "ReturnType",
         returnType: typeof(ReturnType),
         declaringType: typeof(EntryTimePicker),
         defaultValue: ReturnType.Default, defaultBindingMode: BindingMode.OneWay);
        public static readonly BindableProperty RightBadgeTitleProperty =
          BindableProperty.Create(propertyName: "RightBadgeTitle",
          returnType: typeof(string),
          declaringType: typeof(EntryTimePicker),
          defaultValue: string.Empty, defaultBindingMode: BindingMode.OneWay);
        public static readonly BindableProperty RightBadgeTextProperty =
          BindableProperty.Create(propertyName: "RightBadgeText",
          returnType: typeof(string),
          declaringType: typeof(EntryTimePicker),
          defaultValue: string.Empty, defaultBindingMode: BindingMode.TwoWay);
        public static readonly BindableProperty RightBadgeColorProperty =
          BindableProperty.Create(propertyName: "RightBadgeColor",
          returnType: typeof(Color),
          declaringType: typeof(EntryTimePicker),
          defaultValue: Color.Transparent, defaultBindingMode: BindingMode.OneWay);
        public static readonly BindableProperty RightBadgeVisibleProperty =
         BindableProperty.Create(propertyName: "RightBadgeVisible",
         returnType: typeof(bool),
         declaringType: typeof(EntryTimePicker),
         defaultValue: false, defaultBindingMode: BindingMode.OneWay);
        public static readonly BindableProperty HasFrameProperty =
         BindableProperty.Create(propertyName: "HasFrame",
         returnType: typeof(bool),
         declaringType: typeof(EntryTimePicker),
         defaultValue: false, defaultBindingMode: BindingMode.OneWay);
        /// <summary>
        /// Border color that both recolor handlers restore when the control leaves the error or
        /// read-only state; it defaults to transparent.
        /// </summary>
        public static readonly BindableProperty FrameBorderColorProperty =
          BindableProperty.Create(propertyName: "FrameBorderColor",
          returnType: typeof(Color),
          declaringType: typeof(EntryTimePicker),
          defaultValue: Color.Transparent, defaultBindingMode: BindingMode.OneWay);
        public static readonly BindableProperty FrameBackgroundColorPropery =
         BindableProperty.Create(propertyName: "FrameBackgroundColor",
         returnType: typeof(Color),
         declaringType: typeof(EntryTimePicker),
         defaultValue: Color.Transparent, defaultBindingMode: BindingMode.OneWay);
        public static readonly BindableProperty ActiveBorderColorProperty =
         BindableProperty.Create(propertyName: "ActiveBorderColor",
         returnType: typeof(Color),
         declaringType: typeof(EntryTimePicker),
         defaultValue: Color.Transparent, defaultBindingMode: BindingMode.OneWay);
        /// <summary>
        /// Red is used by OnHasErrorChanged when no other error color is bound.
        /// </summary>
        public static readonly BindableProperty ErrorBorderColorProperty =
          BindableProperty.Create(propertyName: "ErrorBorderColor",
          returnType: typeof(Color),
          declaringType: typeof(EntryTimePicker),
          defaultValue: Color.Red, defaultBindingMode: BindingMode.OneWay);
        public static readonly BindableProperty RightIconTappedCommandProperty =
         BindableProperty.Create(propertyName: "RightIconTappedCommand",
         returnType: typeof(ICommand),
         declaringType: typeof(EntryTimePicker),
         defaultValue: null);
        /// <summary>
        /// Executed with a null parameter after each picker-driven Time change; when it is null,
        /// the call is skipped.
        /// </summary>
        public static readonly BindableProperty SubmitCommandProperty =
         BindableProperty.Create(propertyName: "SubmitCommand",
         returnType: typeof(ICommand),
         declaringType: typeof(EntryTimePicker),
         defaultValue: null);
        public static readonly BindableProperty TextChangedCommandProperty =
         BindableProperty.Create(propertyName: "TextChangedCommand",
         returnType: typeof(ICommand),
         declaringType: typeof(EntryTimePicker),
         defaultValue: null);
        public static readonly BindableProperty IsReadonlyProperty =
        BindableProperty.Create(propertyName: "IsReadonly",
        returnType: typeof(bool),
        declaringType: typeof(EntryTimePicker),
        defaultValue: false,
        defaultBindingMode: BindingMode.TwoWay,
        propertyChanged: OnIsReadonlyChanged);

        public static readonly BindableProperty HasErrorProperty =
        BindableProperty.Create(propertyName: "HasError",
        returnType: typeof(bool),
        declaringType: typeof(EntryTimePicker),
        defaultValue: false,
        defaultBindingMode: BindingMode.TwoWay,
        propertyChanged: OnHasErrorChanged);

        public static readonly BindableProperty ErrorMessageProperty =
        BindableProperty.Create(propertyName: "ErrorMessage",
        returnType: typeof(string),
        declaringType: typeof(EntryTimePicker),
        defaultBindingMode: BindingMode.TwoWay);

        public string Text
        {
            get => (string)GetValue(TextProperty);
            set => SetValue(TextProperty, value);
        }
        /// <summary>
        /// Assigning through this property writes Text directly and TimeChanged writes it as well.
        /// A binding that sets TimeProperty goes only through TimeChanged.
        /// </summary>
        public TimeSpan? Time
        {
            get => (TimeSpan?)GetValue(TimeProperty);
            set
            {
                SetValue(TimeProperty, value);
                Text = value.ToReadableString();
            }
        }
        public string Title
        {
            get => (string)GetValue(TitleProperty);
            set => SetValue(TitleProperty, value);
        }
        public ReturnType ReturnType
        {
            get => (ReturnType)GetValue(ReturnTypeProperty);
            set => SetValue(ReturnTypeProperty, value);
        }
        public string LeftIconCode
        {
            get => (string)GetValue(LeftIconCodeProperty);
            set => SetValue(LeftIconCodeProperty, value);
        }
        public string RightIconCode
        {
            get => (string)GetValue(RightIconCodeProperty);
            set => SetValue(RightIconCodeProperty, value);
        }
        public bool RightIconVisible
        {
            get => (bool)GetValue(RightIconVisibleProperty);
            set => SetValue(RightIconVisibleProperty, value);
        }
        public bool RightBadgeVisible
        {
            get => (bool)GetValue(RightBadgeVisibleProperty);
            set => SetValue(RightBadgeVisibleProperty, value);
        }
        public string RightBadgeTitle
        {
            get => (string)GetValue(RightBadgeTitleProperty);
            set => SetValue(RightBadgeTitleProperty, value);
        }
        public string RightBadgeText
        {
            get => (string)GetValue(RightBadgeTextProperty);
            set => SetValue(RightBadgeTextProperty, value);
        }
        public Color RightBadgeColor
        {
            get => (Color)GetValue(RightBadgeColorProperty);
            set => SetValue(RightBadgeColorProperty, value);
        }
        public ICommand RightIconTappedCommand
        {
            get => (ICommand)GetValue(RightIconTappedCommandProperty);
            set => SetValue(RightIconTappedCommandProperty, value);
        }
        public ICommand SubmitCommand
        {
            get => (ICommand)GetValue(SubmitCommandProperty);
            set => SetValue(SubmitCommandProperty, value);
        }
        public ICommand TextChangedCommand
        {
            get => (ICommand)GetValue(TextChangedCommandProperty);
            set => SetValue(TextChangedCommandProperty, value);
        }
        public bool HasFrame
        {
            get => (bool)GetValue(HasFrameProperty);
            set => SetValue(HasFrameProperty, value);
        }
        public Color FrameBorderColor
        {
            get => (Color)GetValue(FrameBorderColorProperty);
            set => SetValue(FrameBorderColorProperty, value);
        }
        public Color ActiveBorderColor
        {
            get => (Color)GetValue(ActiveBorderColorProperty);
            set => SetValue(ActiveBorderColorProperty, value);
        }
        public Color ErrorBorderColor
        {
            get => (Color)GetValue(ErrorBorderColorProperty);
            set => SetValue(ErrorBorderColorProperty, value);
        }
        public Color FrameBackgroundColor
        {
            get => (Color)GetValue(FrameBackgroundColorPropery);
            set => SetValue(FrameBackgroundColorPropery, value);
        }
        /// <summary>
        /// Declared with the same name as the non-virtual base Focus, so a call through an
        /// EntryTimePicker reference reaches this method, while a call through a VisualElement
        /// reference reaches the base one. It focuses the text entry, not the picker, and does
        /// nothing while IsEnabled is false.
        /// </summary>
        public void Focus()
        {
            if (this.IsEnabled)
            {
                this.entryElement.Focus();
            }
        }
        /// <summary>
        /// Moves the title label to its raised position. The animated branch runs the translation
        /// and the font-size animation together, each for 100 ms, and completes when both finish.
        /// The other branch sets the same end values at once.
        /// </summary>
        private async Task TransitionToTitle(bool animated)
        {
            if (animated)
            {
                Task<bool> t1 = labelTitle.TranslateTo(5, _topMargin, 100);
                Task t2 = SizeTo(_titleFontSize);
                await Task.WhenAll(t1, t2);
            }
            else
            {
                labelTitle.TranslationX = 5;
                labelTitle.TranslationY = _topMargin;
                labelTitle.FontSize = _titleFontSize;
            }
        }
        /// <summary>
        /// Reverse of TransitionToTitle: Y returns to 0 and the font returns to placeholder size. X
        /// stays at 5 in both states, so only vertical position and size change.
        /// </summary>
        private async Task TransitionToPlaceholder(bool animated)
        {
            if (animated)
            {
                Task<bool> t1 = labelTitle.TranslateTo(5, 0, 100);
                Task t2 = SizeTo(_placeholderFontSize);
                await Task.WhenAll(t1, t2);
            }
            else
            {
                labelTitle.TranslationX = 5;
                labelTitle.TranslationY = 0;
                labelTitle.FontSize = _placeholderFontSize;
            }
        }
        /// <summary>
        /// True only while Handle_Tapped seeds the hidden picker's Time.
        /// </summary>
        private bool _seedingPicker;
        private void Handle_Tapped(object sender, EventArgs e)
        {
            // Returning before seeding means a read-only control never opens the picker at all.
            if (IsReadonly)
                return;            
            // Seeds the hidden picker with the current value before opening it, so the dialog
            // starts at the existing time. A null Time opens at 00:00. Setting the same TimeSpan
            // the picker already holds raises no change, and a change made by seeding is ignored
            // by OnTimePickerPropertyChanged, so opening alone submits nothing.
            _seedingPicker = true;
            this.timePicker.Time = Time.GetValueOrDefault();
            _seedingPicker = false;
            timePicker.Focus();
        }
        /// <summary>
        /// Animates labelTitle.FontSize linearly from its current value to fontSize over 100 ms,
        /// stepping every 5 ms, and turns the animation's finished callback into a task. The
        /// callback's flag becomes the task result. Example: going from 16 to 12, the size is 14 at
        /// 50 ms.
        /// </summary>
        private Task SizeTo(int fontSize)
        {
            Action<double> callback = input => labelTitle.FontSize = input;
            double startingHeight = labelTitle.FontSize;
            double endingHeight = fontSize;
            uint rate = 5;
            uint length = 100;
            Easing easing = Easing.Linear;
            var taskCompletionSource = new TaskCompletionSource<bool>();
            // The returned task completes only when this finished callback runs, so callers
            // awaiting SizeTo wait until the animation ends.
            labelTitle.Animate("invis", callback, startingHeight, endingHeight, rate, length, easing, (v, c) => taskCompletionSource.SetResult(c));
            return taskCompletionSource.Task;
        }
        /// <summary>
        /// Listens to every property change of the picker and acts only on Time outside seeding.
        /// The value goes through the Time setter, so Text and the title follow, and then
        /// SubmitCommand runs. If the user picks the time that was seeded, the picker raises no
        /// change and nothing is submitted.
        /// </summary>
        private void OnTimePickerPropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            if (e.PropertyName == "Time" && !_seedingPicker)
            {
                // The picker's Time is a non-nullable TimeSpan, so after any pick handled here,
                // Time holds a value and is no longer null.
                this.Time = timePicker.Time;
                this.SubmitCommand?.Execute(null);
            }
        }
    }    
}
