/*
 * A date input control that pairs a framed, tappable area and a DatePicker with a floating title
 * label. The datePicker handlers copy the picker's date into the bindable Date, which formats it
 * as day.month.four-digit-year into Text and runs SubmitCommand. Each change of Text then moves
 * the title label above the field when Text is non-empty, or back to the placeholder position when
 * it is empty. Validate runs the ValidationRules list against Text and sets HasError and
 * ErrorMessage. The HasError and IsReadonly change callbacks both recolor the frame, icons and
 * labels from theme resources, so whichever of them changed last decides the look.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Threading.Tasks;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;
using System.Windows.Input;
using ReturnType = Xamarin.Forms.ReturnType;

namespace belnetor.Mde.Next.Controls
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class EntryDatePicker : ContentView
    {
        /// <summary>
        /// Two-way by default, and its change callback drives the title position; it is normally
        /// filled from Date rather than typed.
        /// </summary>
        public static readonly BindableProperty TextProperty = BindableProperty.Create("Text", typeof(string), typeof(EntryDatePicker), string.Empty, propertyChanged: HandleBindingPropertyChangedDelegate, defaultBindingMode: BindingMode.TwoWay);        
        /// <summary>
        /// Nullable so that "no date chosen" can be held; a null Date turns Text into null, which
        /// sends the title back to the placeholder position through the Text callback.
        /// </summary>
        public static readonly BindableProperty DateProperty = BindableProperty.Create("Date", typeof(DateTime?), typeof(EntryDatePicker), null, propertyChanged: DateChanged, defaultBindingMode: BindingMode.TwoWay);
        public static readonly BindableProperty TitleProperty = BindableProperty.Create("Title", typeof(string), typeof(EntryDatePicker), string.Empty, BindingMode.TwoWay);
        public static readonly BindableProperty LeftIconCodeProperty = BindableProperty.Create("LeftIconCode", typeof(string), typeof(EntryDatePicker), string.Empty, BindingMode.OneWay);
        public static readonly BindableProperty RightIconCodeProperty = BindableProperty.Create("RightIconCode", typeof(string), typeof(EntryDatePicker), string.Empty, BindingMode.OneWay);
        public static readonly BindableProperty RightIconVisibleProperty = BindableProperty.Create("RightIconVisible", typeof(bool), typeof(EntryDatePicker), false, BindingMode.OneWay);
        public static readonly BindableProperty ReturnTypeProperty = BindableProperty.Create("ReturnType", typeof(ReturnType), typeof(EntryDatePicker), default(ReturnType), BindingMode.OneWay);

        public static readonly BindableProperty RightBadgeTitleProperty = BindableProperty.Create("RightBadgeTitle", typeof(string), typeof(EntryDatePicker), string.Empty, BindingMode.OneWay);
        public static readonly BindableProperty RightBadgeTextProperty = BindableProperty.Create("RightBadgeText", typeof(string), typeof(EntryDatePicker), string.Empty, BindingMode.TwoWay);
        public static readonly BindableProperty RightBadgeColorProperty = BindableProperty.Create("RightBadgeColor", typeof(Color), typeof(EntryDatePicker), Color.Transparent, BindingMode.OneWay);
        public static readonly BindableProperty RightBadgeVisibleProperty = BindableProperty.Create("RightBadgeVisible", typeof(bool), typeof(EntryDatePicker), false, BindingMode.OneWay);

        /// <summary>
        /// FrameBorderColor is what both state callbacks restore when the error or read-only state
        /// ends, while ErrorBorderColor (red by default) is what OnHasErrorChanged paints when an
        /// error is raised.
        /// </summary>
        public static readonly BindableProperty HasFrameProperty = BindableProperty.Create("HasFrame", typeof(bool), typeof(EntryDatePicker), false, BindingMode.OneWay);
        public static readonly BindableProperty FrameBorderColorProperty = BindableProperty.Create("FrameBorderColor", typeof(Color), typeof(EntryDatePicker), Color.Transparent, BindingMode.OneWay);
        public static readonly BindableProperty FrameBackgroundColorPropery = BindableProperty.Create("FrameBackgroundColor", typeof(Color), typeof(EntryDatePicker), Color.White, BindingMode.OneWay);
        public static readonly BindableProperty ActiveBorderColorProperty = BindableProperty.Create("ActiveBorderColor", typeof(Color), typeof(EntryDatePicker), Color.Transparent, BindingMode.OneWay);
        public static readonly BindableProperty ErrorBorderColorProperty = BindableProperty.Create("ErrorBorderColor", typeof(Color), typeof(EntryDatePicker), Color.Red, BindingMode.OneWay);

        public static readonly BindableProperty RightIconTappedCommandProperty = BindableProperty.Create("RightIconTappedCommand", typeof(ICommand), typeof(EntryDatePicker), default(ICommand), BindingMode.OneWay);

        /// <summary>
        /// Executed with a null parameter each time the picker's date is copied into Date;
        /// CanExecute is not consulted first.
        /// </summary>
        public static readonly BindableProperty SubmitCommandProperty = BindableProperty.Create("SubmitCommand", typeof(ICommand), typeof(EntryDatePicker), default(ICommand), BindingMode.OneWay);
        public static readonly BindableProperty TextChangedCommandProperty = BindableProperty.Create("TextChangedCommand", typeof(ICommand), typeof(EntryDatePicker), default(ICommand), BindingMode.OneWay);

        /// <summary>
        /// Both callbacks repaint the control, and Xamarin.Forms only invokes them when the value
        /// actually changes, so assigning the current value again does not repaint.
        /// </summary>
        public static readonly BindableProperty IsReadonlyProperty = BindableProperty.Create("IsReadonly", typeof(bool), typeof(EntryDatePicker), false, BindingMode.TwoWay, propertyChanged: OnIsReadonlyChanged);
        public static readonly BindableProperty HasErrorProperty = BindableProperty.Create("HasError", typeof(bool), typeof(EntryDatePicker), false, BindingMode.TwoWay, propertyChanged: OnHasErrorChanged);
        public static readonly BindableProperty ErrorMessageProperty = BindableProperty.Create("ErrorMessage", typeof(string), typeof(EntryDatePicker), null, BindingMode.TwoWay);

        public string ErrorMessage
        {
            get { return (string)GetValue(ErrorMessageProperty); }
            set { SetValue(ErrorMessageProperty, value); }
        }
        /// <summary>
        /// Checks Text, the formatted date string, not Date, so each rule sees text in
        /// day.month.year form or null.
        /// </summary>
        public void Validate()
        {
            // Cleared first so that a passing run removes an earlier failure; ErrorMessage is left
            // as it was when every rule passes.
            HasError = false;

            foreach (var rule in ValidationRules)
            {
                // The first failing rule wins and later rules are not run, so the list order
                // decides which message is shown; an empty list leaves HasError false.
                if (!rule.Validate(Text))
                {
                    HasError = true;
                    ErrorMessage = rule.ValidationMessage;
                    break;
                }
            }
        }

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
        /// Raising an error paints the frame border, right icon and title in ErrorBorderColor;
        /// clearing it restores FrameBorderColor and the theme colors.
        /// </summary>
        static void OnHasErrorChanged(BindableObject bindable, object oldValue, object newValue)
        {
            var disposableEntry = bindable as EntryDatePicker;

            if ((bool)newValue)
            {
                disposableEntry.MainFrame.BorderColor = disposableEntry.ErrorBorderColor;
                disposableEntry.iconRight.TextColor = disposableEntry.ErrorBorderColor;
                disposableEntry.labelTitle.TextColor = disposableEntry.ErrorBorderColor;
            }
            else
            {
                // Both keys must exist in Application.Current.Resources and hold Color values, or
                // the lookup or cast fails.
                var textColor = (Color)Application.Current.Resources["NormalTextColor"];
                var interactiveColor = (Color)Application.Current.Resources["Interactive"];
                disposableEntry.MainFrame.BorderColor = disposableEntry.FrameBorderColor;
                disposableEntry.iconLeft.TextColor = textColor;
                disposableEntry.iconRight.TextColor = textColor;
                // The title returns to the "Interactive" color here, whereas OnIsReadonlyChanged
                // gives it NormalTextColor.
                disposableEntry.labelTitle.TextColor = interactiveColor;
            }
        }

        /// <summary>
        /// Entering read-only paints every part in the "Disabled" resource color and clears the
        /// entry background; leaving it restores FrameBorderColor and NormalTextColor.
        /// </summary>
        static void OnIsReadonlyChanged(BindableObject bindable, object oldValue, object newValue)
        {
            var disposableEntry = bindable as EntryDatePicker;

            if ((bool)newValue)
            {
                var disabledColor = (Color)Application.Current.Resources["Disabled"];
                disposableEntry.MainFrame.BorderColor = disabledColor;
                disposableEntry.iconLeft.TextColor = disabledColor;
                disposableEntry.iconLeft.TextColor = disabledColor;

                disposableEntry.entryElement.BackgroundColor = Color.Transparent;
                disposableEntry.entryElement.TextColor = disabledColor;
                disposableEntry.labelTitle.TextColor = disabledColor;
                disposableEntry.iconRight.TextColor = disabledColor;
            }
            else
            {
                var textColor = (Color)Application.Current.Resources["NormalTextColor"];
                disposableEntry.MainFrame.BorderColor = disposableEntry.FrameBorderColor;
                disposableEntry.iconLeft.TextColor = textColor;
                disposableEntry.iconLeft.TextColor = textColor;

                disposableEntry.entryElement.TextColor = textColor;
                disposableEntry.labelTitle.TextColor = textColor;
                disposableEntry.iconRight.TextColor = textColor;
            }
        }

        /// <summary>
        /// Together these float the title 14 units up and shrink it from 16 to 12 when a date is
        /// shown, and return it to offset 0 at size 16 when empty.
        /// </summary>
        private readonly int _placeholderFontSize = 16;
        private readonly int _titleFontSize = 12;
        private readonly int _topMargin = -14;
        
        /// <summary>
        /// Callers fill this list; the setter is private so the list object itself stays the one
        /// Validate iterates.
        /// </summary>
        public List<IValidationRule> ValidationRules { get; private set; } = new List<IValidationRule>();
        public EntryDatePicker()
        {
            // Creates the named elements (MainFrame, labelTitle, iconLeft, iconRight,
            // entryElement, datePicker) that every change callback dereferences.
            InitializeComponent();
            IsEnabled = IsEnabled;
        }

        /// <summary>
        /// Runs for Date changes made through bindings or SetValue, so a bound Date also updates
        /// Text, not only assignments through the Date property.
        /// </summary>
        static private void DateChanged(BindableObject bindable, object oldValue, object newValue)
        {
            var entryControl = bindable as EntryDatePicker;
            // A null date yields a null Text through the null-conditional, which the Text callback
            // treats as empty.
            entryControl.Text = ((DateTime?)newValue)?.ToString("dd.MM.yyyy");
        }

        /// <summary>
        /// Runs on every Text change and always uses the non-animated path, so the title jumps
        /// instead of sliding; that path has no awaits of its own, so it finishes before the
        /// callback returns.
        /// </summary>
        static async void HandleBindingPropertyChangedDelegate(BindableObject bindable, object oldValue, object newValue)
        {
            var control = (bindable as EntryDatePicker);
            if (!string.IsNullOrEmpty((string)newValue))
            {
                await control.TransitionToTitle(false);
            }
            else
            {
                await control.TransitionToPlaceholder(false);
            }
        }

        public string Text
        {
            get => (string)GetValue(TextProperty);
            set => SetValue(TextProperty, value);
        }

        public DateTime? Date
        {
            get => (DateTime?)GetValue(DateProperty);
            set {
                SetValue(DateProperty, value);
                // Setting Text here as well re-syncs Text even when the same date is assigned
                // again, because SetValue skips DateChanged when the value is equal.
                Text = value?.ToString("dd.MM.yyyy");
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
        /// The animated branch moves and shrinks the label at once, awaiting both; the other sets
        /// the final values immediately.
        /// </summary>
        async Task TransitionToTitle(bool animated)
        {
            if (animated)
            {
                // TranslateTo and SizeTo both run for 100 ms, so the slide and the font shrink
                // finish together.
                var t1 = labelTitle.TranslateTo(5, _topMargin, 100);
                var t2 = SizeTo(_titleFontSize);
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
        /// Mirror of TransitionToTitle, moving to offset 0 and the larger placeholder font size.
        /// </summary>
        async Task TransitionToPlaceholder(bool animated)
        {
            if (animated)
            {
                var t1 = labelTitle.TranslateTo(5, 0, 100);
                var t2 = SizeTo(_placeholderFontSize);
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
        /// In read-only mode the tap is ignored; otherwise focusing datePicker opens the platform
        /// date dialog.
        /// </summary>
        void Handle_Tapped(object sender, EventArgs e)
        {
            if (IsReadonly)
                return;

            datePicker.Focus();
        }

        /// <summary>
        /// Returns a task that completes when the font-size animation finishes; its result is the
        /// animation's cancelled flag, true when the animation was aborted.
        /// </summary>
        Task<bool> SizeTo(int fontSize)
        {
            var tcs = new TaskCompletionSource<bool>();

            var transition = new Action<double>((double input) =>
            {
                labelTitle.FontSize = input;
            });

            // Steps the font size linearly from its current value to the target every 5 ms over
            // 100 ms; the "invis" name identifies this animation on labelTitle.
            labelTitle.Animate("invis", transition, labelTitle.FontSize, fontSize, 5, 100, Easing.Linear, (v, c) => tcs.SetResult(c));

            return tcs.Task;
        }

        /// <summary>
        /// Only "Date" notifications matter; the picker's non-null date is copied into Date, which
        /// updates Text, and then SubmitCommand runs if one is bound.
        /// </summary>
        private void OnDatePickerPropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            if (e.PropertyName == "Date")
            {
                Date = datePicker.Date;
                SubmitCommand?.Execute(null);
            }
        }

        /// <summary>
        /// Behaves the same as OnDatePickerPropertyChanged: copies the picker's date into Date and
        /// runs SubmitCommand.
        /// </summary>
        private void datePicker_PropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            if (e.PropertyName == "Date")
            {
                Date = datePicker.Date;
                SubmitCommand?.Execute(null);
            }
        }

        private void datePicker_DateSelected(object sender, DateChangedEventArgs e)
        {

        }



        /// <summary>
        /// Commits the picker's date when focus leaves, but only if it differs from Date or no date
        /// was set yet, so an unchanged date does not submit twice.
        /// </summary>
        private void datePicker_Unfocused(object sender, FocusEventArgs e)
        {
            // Example: with Date null, closing the picker without picking still adopts the
            // picker's displayed date and runs SubmitCommand; if Date already equals the picker's
            // date, nothing happens.
            if (!Date.HasValue || Date.Value != datePicker.Date)
            {
                Date = datePicker.Date;
                SubmitCommand?.Execute(null);
            }
        }
    }
}
