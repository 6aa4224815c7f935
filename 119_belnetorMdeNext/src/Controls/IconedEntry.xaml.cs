/*
 * An entry control with a floating title label, left and right icons, a badge, input masking and
 * validation, whose colours follow its focus, error and read-only states. A change to Text goes to
 * HandleBindingPropertyChangedDelegate, which places the title without animation while the inner
 * entry is unfocused, normalises decimal text when IsNummeric is set, and then runs Validate.
 * Validate sets HasError, and the HasError change handler recolours the frames, icons and title.
 * The focus handlers animate the title between its placeholder and title positions through
 * TranslateTo and SizeTo; on unfocus the control also validates and, when AutoSubmit is set, runs
 * SubmitWraperCommand. That command forwards to SubmitCommand behind the shared _insubmit flag,
 * and on UWP it first waits 200 ms, a wait that any newer call cancels.
 */
using System;
using System.Linq;
using System.Collections.Generic;
using System.Threading;
using System.Threading.Tasks;
using System.Globalization;
using System.Windows.Input;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;
using Xamarin.CommunityToolkit.Behaviors;

namespace belnetor.Mde.Next.Controls
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class IconedEntry : ContentView
    {
        /// <summary>
        /// TransitionToTitle shrinks the title to 12 and lifts it by 14 units;
        /// TransitionToPlaceholder returns it to offset 0 and size 16.
        /// </summary>
        private readonly int _placeholderFontSize = 16;
        private readonly int _titleFontSize = 12;
        private readonly int _topMargin = -14;
        /// <summary>
        /// Read and written only through Dirty, which raises a change notification; nothing in this
        /// class sets it.
        /// </summary>
        private bool _dirty = false;
        /// <summary>
        /// Shared by both branches of SubmitWraperCommand so that a submit that is still running
        /// turns away any further submit.
        /// </summary>
        private bool _insubmit = false;
        public bool Dirty { get { return _dirty; } set { _dirty = value; OnPropertyChanged(nameof(Dirty)); } }
        public bool IsNummeric { get { return (bool)GetValue(IsNummericProperty); } set { SetValue(IsNummericProperty, value); } }
        public string ErrorMessage { get { return (string)GetValue(ErrorMessageProperty); } set { SetValue(ErrorMessageProperty, value); } }

        /// <summary>
        /// Filled by the caller; the setter is private, so the list instance stays the same for the
        /// control's lifetime. Rules are checked in list order.
        /// </summary>
        public List<IValidationRule> ValidationRules { get; private set; } = new List<IValidationRule>();

        /// <summary>
        /// With no rules, HasError is left as it was, so an error set through SetError survives.
        /// With rules, HasError is reset, and the first failing rule sets the error and ends the
        /// loop. For example, with rules [required, max length] and empty text, only the required
        /// rule's message is shown. When every rule passes, only HasError changes and ErrorMessage
        /// keeps its previous text.
        /// </summary>
        public void Validate()
        {
            if (ValidationRules.Any()) HasError = false;
            foreach (var rule in ValidationRules)
            {
                // Text is passed as it is, including null, so each rule must handle a null value.
                if (!rule.Validate(Text))
                {
                    if (!HasError)
                        SetError(true, rule.ValidationMessage);
                    break;
                }
            }
        }

        public bool AutoSubmit { get { return (bool)GetValue(AutoSubmitProperty); } set { SetValue(AutoSubmitProperty, value); } }
        public bool HasError { get { return (bool)GetValue(HasErrorProperty); } set { SetValue(HasErrorProperty, value); } }

        /// <summary>
        /// The error branch recolours the main frame, the right icon and the title but not the left
        /// icon. The clear branch reads the NormalTextColor and Interactive application resources,
        /// which must exist and hold Color values, or the casts throw. The sub frame is reset to
        /// its normal colour in both branches.
        /// </summary>
        private static void OnHasErrorChanged(BindableObject bindable, object oldValue, object newValue)
        {
            var control = bindable as IconedEntry;

            if ((bool)newValue)
            {
                control.MainFrame.BorderColor = control.ErrorBorderColor;
                control.iconRight.TextColor = control.ErrorBorderColor;
                control.labelTitle.TextColor = control.ErrorBorderColor;
            }
            else
            {
                var text = (Color)Application.Current.Resources["NormalTextColor"];
                var interactive = (Color)Application.Current.Resources["Interactive"];

                control.MainFrame.BorderColor = control.MainFrameBorderColor;
                control.iconLeft.TextColor = text;
                control.iconRight.TextColor = text;
                control.labelTitle.TextColor = interactive;
            }
            control.SubFrame.BorderColor = control.SubFrameBorderColor;

        }

        /// <summary>
        /// Toggles only the inner entry's read-only flag, with none of the recolouring that
        /// IsReadonly does.
        /// </summary>
        public bool IsReadonlyEntry { get { return (bool)GetValue(IsReadonlyEntryProperty); } set { SetValue(IsReadonlyEntryProperty, value); } }

        private static void OnIsReadonlyEntryChanged(BindableObject bindable, object oldValue, object newValue)
        {
            var control = bindable as IconedEntry;
            control.entryElement.IsReadOnly = (bool)newValue;
        }

        public bool IsReadonly { get { return (bool)GetValue(IsReadonlyProperty); } set { SetValue(IsReadonlyProperty, value); } }

        /// <summary>
        /// Read-only mode paints the frame, icons, title and text with the Disabled resource and
        /// makes the entry background transparent. Leaving read-only mode restores the normal
        /// colours.
        /// </summary>
        private static void OnIsReadonlyChanged(BindableObject bindable, object oldValue, object newValue)
        {
            var control = (bindable as IconedEntry);
            control.HasError = false; // clear errors when changing readonly mode 

            // Runs after HasError is cleared, so any colours that OnHasErrorChanged applied are
            // overwritten by these.
            if ((bool)newValue)
            {
                var disabled = (Color)Application.Current.Resources["Disabled"];

                control.MainFrame.BorderColor = disabled;
                control.iconLeft.TextColor = disabled;
                control.iconLeft.TextColor = disabled;
                control.entryElement.IsReadOnly = true;
                control.entryElement.BackgroundColor = Color.Transparent;
                control.entryElement.TextColor = disabled;
                control.labelTitle.TextColor = disabled;
                control.iconRight.TextColor = disabled;
            }
            else
            {
                var text = (Color)Application.Current.Resources["NormalTextColor"];

                control.MainFrame.BorderColor = control.MainFrameBorderColor;
                control.iconLeft.TextColor = text;
                control.iconLeft.TextColor = text;
                control.entryElement.IsReadOnly = false;
                control.entryElement.TextColor = text;
                control.labelTitle.TextColor = (Color)Application.Current.Resources["Interactive"];
                control.iconRight.TextColor = text;
            }
            control.SubFrame.BorderColor = control.SubFrameBorderColor;

        }

        /// <summary>
        /// A plain property, not a bindable one, so the constructor raises the change notification
        /// itself after assigning it.
        /// </summary>
        public ICommand SubmitWraperCommand { get; set; }

        public IconedEntry()
        {
            InitializeComponent();

            var isenabled = IsEnabled;
            IsEnabled = isenabled;

            SubmitWraperCommand = new Command(async () => {
                // On UWP each call cancels the previous pending one, so only the last call within
                // 200 ms reaches SubmitCommand. For example, with two calls 50 ms apart, the first
                // Task.Delay throws TaskCanceledException, which is swallowed, and the second call
                // submits 200 ms after it started.
                if (Device.RuntimePlatform == Device.UWP)
                {
                    _submitWrapperCts?.Cancel();
                    _submitWrapperCts = new CancellationTokenSource();
                    var token = _submitWrapperCts.Token;
                    try
                    {
                        await Task.Delay(200, token);
                        // Checked after the delay, so a submit still executing from an earlier
                        // call makes this one do nothing.
                        if (_insubmit) return;
                        _insubmit = true;
                        try
                        {
                            SubmitCommand?.Execute(null);
                        }
                        finally
                        {
                            _insubmit = false;
                        }
                    }
                    catch (TaskCanceledException)
                    {
                    }
                    catch (Exception)
                    {
                        _insubmit = false;
                    }
                }
                else
                {
                    // On other platforms the command runs at once, and the flag is released as
                    // soon as Execute returns. A re-entrant call returns before the try, so it
                    // does not release the flag of the call still running.
                    if (_insubmit) return;
                    try
                    {
                        _insubmit = true; 
                        SubmitCommand?.Execute(null);
                    }
                    finally
                    {
                        _insubmit = false;
                    }
                }
            });
            // Lets bindings that read SubmitWraperCommand before the constructor assigned it pick
            // up the new instance.
            OnPropertyChanged(nameof(SubmitWraperCommand));
        }

        /// <summary>
        /// A non-blank mask adds a new MaskedBehavior, with '_' as the character for positions not
        /// yet typed, to the behaviors already attached. A null or blank mask removes every
        /// behavior from the inner entry, not only mask behaviors.
        /// </summary>
        private static void HandleBindingMaskPropertyChangedDelegate(BindableObject bindable, object oldValue, object newValue)
        {
            var control = bindable as IconedEntry;
            var mask = newValue?.ToString();
            if (!string.IsNullOrWhiteSpace(mask))
            {
                control.entryElement.Behaviors.Add(new MaskedBehavior
                {
                    Mask = mask,
                    UnMaskedCharacter = '_',
                });
            }
            else
            {
                control.entryElement.Behaviors.Clear();
            }
        }

        /// <summary>
        /// The title is placed before the equality check, so it runs even when the value is
        /// unchanged. With IsNummeric set, assigning Text again re-enters this handler with the
        /// normalised value. For example, "1,5" under a "." culture becomes "1.5" and re-enters;
        /// there "1.5" normalises to itself, so the next assignment changes nothing and the nested
        /// call validates. Validate then runs once more in the outer call.
        /// </summary>
        static async void HandleBindingPropertyChangedDelegate(BindableObject bindable, object oldValue, object newValue)
        {
            var control = bindable as IconedEntry;
            // While the entry has focus, Handle_Focused and Handle_Unfocused control the title
            // position instead.
            if (!control.entryElement.IsFocused)
            {
                if (!string.IsNullOrEmpty((string)newValue))
                {
                    // The non-animated transition has no await, so it completes at once and the
                    // code below runs in the same call.
                    await control.TransitionToTitle(false);
                }
                else
                {
                    await control.TransitionToPlaceholder(false);
                }
            }

            if ((string)oldValue == (string)newValue) return;

            if (control.IsNummeric)
            {
                control.Text = ToDecimalString(newValue?.ToString());
            }

            control.Validate();
        }

        public string Text { get { return (string)GetValue(TextProperty); } set { SetValue(TextProperty, value); } }
        public string Value { get { return (string)GetValue(ValueProperty); } set { SetValue(ValueProperty, value); } }
        public string TextChangedNewValue { get { return (string)GetValue(TextChangedNewValueProperty); } set { SetValue(TextChangedNewValueProperty, value); } }
        public string Title { get { return (string)GetValue(TitleProperty); } set { SetValue(TitleProperty, value); } }
        public bool IsPassword { get { return (bool)GetValue(IsPasswordProperty); } set { SetValue(IsPasswordProperty, value); } }
        public Keyboard Keyboard { get { return (Keyboard)GetValue(KeyboardProperty); } set { SetValue(KeyboardProperty, value); } }
        public ReturnType ReturnType { get { return (ReturnType)GetValue(ReturnTypeProperty); } set { SetValue(ReturnTypeProperty, value); } }
        public string LeftIconCode { get { return (string)GetValue(LeftIconCodeProperty); } set { SetValue(LeftIconCodeProperty, value); } }
        public double LeftIconRotation { get { return (double)GetValue(LeftIconRotationProperty); } set { SetValue(LeftIconRotationProperty, value); } }
        public string RightIconCode { get { return (string)GetValue(RightIconCodeProperty); } set { SetValue(RightIconCodeProperty, value); } }
        public bool LeftIconVisible { get { return (bool)GetValue(LeftIconVisibleProperty); } set { SetValue(LeftIconVisibleProperty, value); } }
        public double RightIconRotation { get { return (double)GetValue(RightIconRotationProperty); } set { SetValue(RightIconRotationProperty, value); } }
        public bool RightIconVisible { get { return (bool)GetValue(RightIconVisibleProperty); } set { SetValue(RightIconVisibleProperty, value); } }

        public bool RightBadgeVisible { get { return (bool)GetValue(RightBadgeVisibleProperty); } set { SetValue(RightBadgeVisibleProperty, value); } }
        public string RightBadgeTitle { get { return (string)GetValue(RightBadgeTitleProperty); } set { SetValue(RightBadgeTitleProperty, value); } }
        public string RightBadgeText { get { return (string)GetValue(RightBadgeTextProperty); } set { SetValue(RightBadgeTextProperty, value); } }
        public Color RightBadgeColor { get { return (Color)GetValue(RightBadgeColorProperty); } set { SetValue(RightBadgeColorProperty, value); } }
        public ICommand RightIconTappedCommand { get { return (ICommand)GetValue(RightIconTappedCommandProperty); } set { SetValue(RightIconTappedCommandProperty, value); } }

        public ICommand SubmitCommand { get { return (ICommand)GetValue(SubmitCommandProperty); } set { SetValue(SubmitCommandProperty, value); } }
        public ICommand UnfocusedCommand { get { return (ICommand)GetValue(UnfocusedCommandProperty); } set { SetValue(UnfocusedCommandProperty, value); } }
        public ICommand TextChangedCommand { get { return (ICommand)GetValue(TextChangedCommandProperty); } set { SetValue(TextChangedCommandProperty, value); } }

        public bool HasFrame { get { return (bool)GetValue(HasFrameProperty); } set { SetValue(HasFrameProperty, value); } }
        public Color MainFrameBorderColor { get { return (Color)GetValue(MainFrameBorderColorProperty); } set { SetValue(MainFrameBorderColorProperty, value); } }
        public Color SubFrameBorderColor { get { return (Color)GetValue(SubFrameBorderColorProperty); } set { SetValue(SubFrameBorderColorProperty, value); } }
        public Color ActiveBorderColor { get { return (Color)GetValue(ActiveBorderColorProperty); } set { SetValue(ActiveBorderColorProperty, value); } }
        public Color ErrorBorderColor { get { return (Color)GetValue(ErrorBorderColorProperty); } set { SetValue(ErrorBorderColorProperty, value); } }
        public Color FrameBackgroundColor { get { return (Color)GetValue(FrameBackgroundColorProperty); } set { SetValue(FrameBackgroundColorProperty, value); } }

        public string Mask { get { return (string)GetValue(MaskProperty); } set { SetValue(MaskProperty, value); } }
        public bool IsRequired { get { return (bool)GetValue(IsRequiredProperty); } set { SetValue(IsRequiredProperty, value); } }


        public bool UseSoftKeyboard
        {
            get
            {
                return entryElement.UseSoftwareKeyboard;
            }
            set
            {
                entryElement.UseSoftwareKeyboard = value;
            }
        }

        /// <summary>
        /// Does nothing while the control is disabled.
        /// </summary>
        public void Focus()
        {
            if (IsEnabled)
            {
                entryElement.Focus();
            }
        }

        /// <summary>
        /// Selects the whole text from position 0; null text gives a selection length of 0.
        /// </summary>
        public void SelectText()
        {
            if (IsEnabled)
            {
                entryElement.CursorPosition = 0;
                entryElement.SelectionLength = entryElement.Text?.Length ?? 0;
            }
        }

        /// <summary>
        /// Read-only entries keep their colours. The second IsFocused check ignores a focus event
        /// that arrives after focus has already moved away.
        /// </summary>
        private async void Handle_Focused(object sender, FocusEventArgs e)
        {

            if (entryElement.IsReadOnly) return;

            if (!entryElement.IsFocused) return;

            // The active colour is applied only without an error, so the error colour stays
            // visible while editing.
            if(!HasError)
            {
                MainFrame.BorderColor = ActiveBorderColor;
                SubFrame.BorderColor = ActiveBorderColor;
            }

            // Non-empty text already shows the title in its raised position, so only an empty
            // field animates it.
            if(string.IsNullOrEmpty(Text))
            {
                await TransitionToTitle(true);
            }
        }

        /// <summary>
        /// Validation runs before the frames are recoloured, so an error found here keeps the error
        /// colours. The check uses IsReadonly, not IsReadonlyEntry, so an entry made read-only only
        /// through IsReadonlyEntry still validates and can auto-submit. The submit runs only after
        /// the title animation finishes.
        /// </summary>
        private async void Handle_Unfocused(object sender, FocusEventArgs e)
        {

            if (entryElement.IsFocused) return;

            if (IsReadonly) return;
 
            Validate();
            if(!HasError)
            {
                MainFrame.BorderColor = MainFrameBorderColor;
                SubFrame.BorderColor = SubFrameBorderColor;
            }

            if(string.IsNullOrEmpty(Text))
            {
                await TransitionToPlaceholder(true);
            }

            if (AutoSubmit) SubmitWraperCommand?.Execute(null);
        }

        /// <summary>
        /// In the animated case the move and the font-size change run at the same time. X stays at
        /// 5 in both states, so only Y and the size differ.
        /// </summary>
        private async Task TransitionToTitle(bool animated)
        {
            if (animated)
            {
                var t1 = labelTitle.TranslateTo(5, _topMargin);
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

        private async Task TransitionToPlaceholder(bool animated)
        {
            if (animated)
            {
                var t1 = labelTitle.TranslateTo(5, 0);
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

        void Handle_Tapped(object sender, EventArgs e)
        {
            Focus();
        }

        /// <summary>
        /// Animates the title's font size from its current value to fontSize under the animation
        /// name "invis" on labelTitle. The length is 5 ms, so the size changes almost at once. The
        /// finished callback completes the task with the animation's cancelled flag.
        /// </summary>
        Task SizeTo(int fontSize)
        {
            var tcs = new TaskCompletionSource<bool>();
            Action<double> callback = input => labelTitle.FontSize = input;

            double startingPoint = labelTitle.FontSize;
            double endingPoint = fontSize;
            uint length = 5u;
            uint rate = 100u;
            Easing easing = Easing.Linear;


            labelTitle.Animate(
                "invis",
                callback: callback,
                start: startingPoint,
                end: endingPoint,
                length: length,
                rate: rate,
                easing: easing,
                finished: (v, c) => tcs.SetResult(c));

            return tcs.Task;
        }
        /// <summary>
        /// HasError is set first, so the recolouring runs before the message changes.
        /// </summary>
        public void SetError(bool error, string message)
        {
            HasError = error;
            ErrorMessage = message;
        }

        /// <summary>
        /// Used only on the UWP path, and replaced on every call so that the next call can cancel
        /// the pending delay.
        /// </summary>
        CancellationTokenSource _submitWrapperCts;
        /// <summary>
        /// Returns null for blank input. Both ',' and '.' are mapped to the culture's decimal
        /// separator, and only the last separator is kept. For example, with ".": "1.234,56"
        /// becomes "1.234.56", the last separator is at index 5, and the result is "1234" + "." +
        /// "56" = "1234.56". For any other separator no mapping happens, and only repeats of that
        /// separator are collapsed.
        /// </summary>
        static string ToDecimalString(string input)
        {
            if (String.IsNullOrWhiteSpace(input)) return null;
            string separator = CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator;

            if (separator == ".")
                input = input.Replace(",", ".");
            if (separator == ",")
                input = input.Replace(".", ",");

            int index = input.LastIndexOf(separator);
            if (index > -1)
                input = input.Substring(0, index).Replace(separator, "") + separator + input.Substring(index + 1);
            return input;
        }

        public static readonly BindableProperty AutoSubmitProperty =
            BindableProperty.Create("AutoSubmit", typeof(bool), typeof(IconedEntry), false);


        /// <summary>
        /// Two-way, and its change handler drives title placement, numeric normalisation and
        /// validation.
        /// </summary>
        public static readonly BindableProperty TextProperty =
            BindableProperty.Create("Text", typeof(string), typeof(IconedEntry), null, BindingMode.TwoWay, null, HandleBindingPropertyChangedDelegate);

        /// <summary>
        /// Two-way with no change handler; nothing in this class reads or writes it.
        /// </summary>
        public static readonly BindableProperty ValueProperty =
     BindableProperty.Create("Value", typeof(string), typeof(IconedEntry), null, BindingMode.TwoWay, null, null);


        /// <summary>
        /// Written by entryElement_TextChanged on every edit of the inner entry, so a binding sees
        /// each keystroke.
        /// </summary>
        public static readonly BindableProperty TextChangedNewValueProperty =
            BindableProperty.Create(nameof(TextChangedNewValue), typeof(string), typeof(IconedEntry), null, BindingMode.TwoWay, null, null);

        public static readonly BindableProperty TitleProperty =
            BindableProperty.Create("Title", typeof(string), typeof(IconedEntry), null);

        public static readonly BindableProperty IsPasswordProperty =
            BindableProperty.Create("IsPassword", typeof(bool), typeof(IconedEntry), false);

        public static readonly BindableProperty LeftIconCodeProperty =
            BindableProperty.Create("LeftIconCode", typeof(string), typeof(IconedEntry), null);

        public static readonly BindableProperty LeftIconRotationProperty =
            BindableProperty.Create("LeftIconRotation", typeof(double), typeof(IconedEntry), 0d);

        public static readonly BindableProperty LeftIconVisibleProperty =
            BindableProperty.Create("LeftIconVisible", typeof(bool), typeof(IconedEntry), false);

        public static readonly BindableProperty RightIconCodeProperty =
            BindableProperty.Create("RightIconCode", typeof(string), typeof(IconedEntry), null);

        public static readonly BindableProperty RightIconRotationProperty =
            BindableProperty.Create("RightIconRotation", typeof(double), typeof(IconedEntry), 0d);

        public static readonly BindableProperty RightIconVisibleProperty =
            BindableProperty.Create("RightIconVisible", typeof(bool), typeof(IconedEntry), false);

        public static readonly BindableProperty ReturnTypeProperty =
            BindableProperty.Create("ReturnType", typeof(ReturnType), typeof(IconedEntry), ReturnType.Default);


        public static readonly BindableProperty RightBadgeTitleProperty =
            BindableProperty.Create("RightBadgeTitle", typeof(string), typeof(IconedEntry), null);

        public static readonly BindableProperty RightBadgeTextProperty =
            BindableProperty.Create("RightBadgeText", typeof(string), typeof(IconedEntry), null);

        public static readonly BindableProperty RightBadgeColorProperty =
     BindableProperty.Create("RightBadgeColor", typeof(Color), typeof(IconedEntry), null);

        public static readonly BindableProperty RightBadgeVisibleProperty =
            BindableProperty.Create("RightBadgeVisible", typeof(bool), typeof(IconedEntry), false);


        public static readonly BindableProperty HasFrameProperty =
            BindableProperty.Create("HasFrameProperty", typeof(bool), typeof(IconedEntry), false);

        public static readonly BindableProperty MainFrameBorderColorProperty =
            BindableProperty.Create("MainFrameBorderColor", typeof(Color), typeof(IconedEntry), Color.Transparent);

        public static readonly BindableProperty SubFrameBorderColorProperty =
            BindableProperty.Create("SubFrameBorderColor", typeof(Color), typeof(IconedEntry), Color.Transparent);

        public static readonly BindableProperty FrameBackgroundColorProperty =
            BindableProperty.Create("FrameBackgroundColor", typeof(Color), typeof(IconedEntry), Color.Transparent);

        /// <summary>
        /// Both ActiveBorderColor and ErrorBorderColor default to red, so focus and error look the
        /// same unless one of them is set.
        /// </summary>
        public static readonly BindableProperty ActiveBorderColorProperty =
            BindableProperty.Create("ActiveBorderColor", typeof(Color), typeof(IconedEntry), Color.Red);

        public static readonly BindableProperty ErrorBorderColorProperty =
            BindableProperty.Create("ErrorBorderColor", typeof(Color), typeof(IconedEntry), Color.Red);

        public static readonly BindableProperty RightIconTappedCommandProperty =
            BindableProperty.Create("RightIconTappedCommand", typeof(ICommand), typeof(IconedEntry), null);

        public static readonly BindableProperty SubmitCommandProperty =
            BindableProperty.Create("SubmitCommand", typeof(ICommand), typeof(IconedEntry), null);

        public static readonly BindableProperty UnfocusedCommandProperty =
            BindableProperty.Create("UnfocusedCommand", typeof(ICommand), typeof(IconedEntry), null);

        public static readonly BindableProperty TextChangedCommandProperty =
            BindableProperty.Create("TextChangedCommand", typeof(ICommand), typeof(IconedEntry), null);

        /// <summary>
        /// Its handler also clears HasError on every change, in either direction.
        /// </summary>
        public static readonly BindableProperty IsReadonlyProperty =
            BindableProperty.Create("IsReadonly", typeof(bool), typeof(IconedEntry), false, propertyChanged: OnIsReadonlyChanged);

        public static readonly BindableProperty IsReadonlyEntryProperty =
            BindableProperty.Create("IsReadonlyEntry", typeof(bool), typeof(IconedEntry), false, propertyChanged: OnIsReadonlyEntryChanged);

        public static readonly BindableProperty HasErrorProperty =
            BindableProperty.Create("HasError", typeof(bool), typeof(IconedEntry), false, propertyChanged: OnHasErrorChanged);

        public static readonly BindableProperty ErrorMessageProperty =
              BindableProperty.Create("ErrorMessage", typeof(string), typeof(IconedEntry), null);

        public static readonly BindableProperty IsRequiredProperty =
           BindableProperty.Create("IsRequired", typeof(bool), typeof(IconedEntry), false);

        /// <summary>
        /// One-way; each change goes through HandleBindingMaskPropertyChangedDelegate to add or
        /// clear behaviors.
        /// </summary>
        public static readonly BindableProperty MaskProperty =
            BindableProperty.Create(nameof(Mask), typeof(string), typeof(IconedEntry), null, BindingMode.OneWay, propertyChanged: HandleBindingMaskPropertyChangedDelegate);

        /// <summary>
        /// Has no change handler, so setting it affects only the next change to Text.
        /// </summary>
        public static readonly BindableProperty IsNummericProperty =
            BindableProperty.Create(nameof(IsNummeric), typeof(bool), typeof(IconedEntry), false);
        /// <summary>
        /// Copies the inner entry's new text into TextChangedNewValue; TextChangedCommand is not
        /// run here.
        /// </summary>
        private void entryElement_TextChanged(object sender, TextChangedEventArgs e)
        {
            TextChangedNewValue = e.NewTextValue;
        }
    }
}
