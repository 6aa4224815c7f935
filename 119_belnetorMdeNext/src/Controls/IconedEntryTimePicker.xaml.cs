/*
 * A time field that keeps a string Text and a nullable TimeSpan Time in step, with a hidden
 * TimePicker for choosing a time. Text that parses exactly as hh:mm:ss becomes Time, and setting
 * Time writes its readable form into Text and into the inner IconedEntry, so either side can be
 * bound two-way. ShowTimePickerCommand seeds the picker from Time and focuses it, and a time the
 * user picks reaches OnTimePickerPropertyChanged, which stores it in Time and runs
 * SubmitWraperCommand. That wrapper parses the typed Text once more and then calls the bound
 * SubmitCommand, with a guard against nested calls. Most other bindable properties only store
 * values, and this code does not read them.
 */
using System;
using System.ComponentModel;
using System.Globalization;
using System.Windows.Input;
using belnetor.Mde.Next.Data;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace belnetor.Mde.Next.Controls
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class IconedEntryTimePicker : ContentView
    {
        private ICommand _showTimePickerCommand;
        /// <summary>
        /// It is assigned in the constructor after InitializeComponent, so the setter raises
        /// PropertyChanged to let bindings made during initialization pick up the command.
        /// </summary>
        public ICommand ShowTimePickerCommand
        {
            get => _showTimePickerCommand;
            set
            {
                _showTimePickerCommand = value;
                OnPropertyChanged(nameof(ShowTimePickerCommand));
            }
        }
        /// <summary>
        /// The property is bound two-way, and TextChanged below runs on every change, whether it
        /// comes from a binding or from the Time setter.
        /// </summary>
        public static readonly BindableProperty TextProperty = BindableProperty.Create(nameof(Text), typeof(string), typeof(IconedEntryTimePicker), string.Empty,
            BindingMode.TwoWay, null, TextChanged);

        /// <summary>
        /// Runs on every Text change, including the one made by the Time setter. Time is assigned
        /// only when the text parses as hh:mm:ss, the form the Time setter writes and the "__:__:__"
        /// masks give; otherwise (also a partial "07:05" while typing) it keeps its last value.
        /// </summary>
        private static void TextChanged(BindableObject bindable, object oldValue, object newValue)
        {
            var control = bindable as IconedEntryTimePicker;
            // For example, "07:05:30" gives 7 h 5 min 30 s and sets Time, and the Time setter then
            // writes Text again. If the written text equals what was parsed, Xamarin.Forms raises
            // no further change and the exchange stops. The invariant culture with escaped colons
            // makes the separator a fixed literal.
            if (TimeSpan.TryParseExact((string) newValue, @"hh\:mm\:ss", CultureInfo.InvariantCulture, TimeSpanStyles.None,
                out var time))
                control.Time = time;
        }

        public string Text
        {
            get => (string) GetValue(TextProperty);
            set => SetValue(TextProperty, value);
        }

        public static readonly BindableProperty ValueProperty = BindableProperty.Create(nameof(Value), typeof(string), typeof(IconedEntryTimePicker), string.Empty,
            BindingMode.TwoWay);

        public string Value
        {
            get => (string) GetValue(ValueProperty);
            set => SetValue(ValueProperty, value);
        }

        public static readonly BindableProperty TitleProperty = BindableProperty.Create(nameof(Title), typeof(string), typeof(IconedEntryTimePicker), string.Empty,
            BindingMode.TwoWay);



        public string Title
        {
            get => (string) GetValue(TitleProperty);
            set => SetValue(TitleProperty, value);
        }

        public static readonly BindableProperty IsPasswordProperty = BindableProperty.Create(nameof(IsPassword), typeof(bool), typeof(IconedEntryTimePicker), false,
            BindingMode.OneWay);

        public bool IsPassword
        {
            get => (bool)this.GetValue(IsPasswordProperty);
            set => this.SetValue(IsPasswordProperty, value);
        }

        /// <summary>
        /// The coerceValue turns a null assignment or a null binding into Keyboard.Default, so the
        /// getter does not return null.
        /// </summary>
        public static readonly BindableProperty KeyboardProperty = BindableProperty.Create(nameof(Keyboard),
            typeof(Keyboard), typeof(IconedEntryTimePicker), Keyboard.Default, BindingMode.OneWay,
            coerceValue: (o, v) => (Keyboard) v ?? Keyboard.Default);

        public Keyboard Keyboard
        {
            get => (Keyboard)GetValue(KeyboardProperty);
            set => SetValue(KeyboardProperty, value);
        }


        public static readonly BindableProperty LeftIconCodeProperty =
            BindableProperty.Create(nameof(LeftIconCode), typeof(string), typeof(IconedEntryTimePicker), string.Empty,
                BindingMode.OneWay);

        public string LeftIconCode
        {
            get => (string)GetValue(LeftIconCodeProperty);
            set => SetValue(LeftIconCodeProperty, value);
        }

        public static readonly BindableProperty RightIconCodeProperty =
            BindableProperty.Create(nameof(RightIconCode), typeof(string), typeof(IconedEntryTimePicker), string.Empty,
                BindingMode.OneWay);

        public string RightIconCode
        {
            get => (string)GetValue(RightIconCodeProperty);
            set => SetValue(RightIconCodeProperty, value);
        }

        public static readonly BindableProperty RightIconVisibleProperty =
            BindableProperty.Create(nameof(RightIconVisible), typeof(bool), typeof(IconedEntryTimePicker), false,
                BindingMode.OneWay);

        public bool RightIconVisible
        {
            get => (bool)GetValue(RightIconVisibleProperty);
            set => SetValue(RightIconVisibleProperty, value);
        }

        public static readonly BindableProperty ReturnTypeProperty =
            BindableProperty.Create(nameof(ReturnType), typeof(ReturnType), typeof(IconedEntryTimePicker), ReturnType.Default, BindingMode.OneWay);

        public ReturnType ReturnType
        {
            get => (ReturnType)GetValue(ReturnTypeProperty);
            set => SetValue(ReturnTypeProperty, value);
        }

        public static readonly BindableProperty RightBadgeTitleProperty =
            BindableProperty.Create(nameof(RightBadgeTitle), typeof(string), typeof(IconedEntryTimePicker), string.Empty,
                BindingMode.OneWay);

        public string RightBadgeTitle
        {
            get => (string)GetValue(RightBadgeTitleProperty);
            set => SetValue(RightBadgeTitleProperty, value);
        }

        public static readonly BindableProperty RightBadgeTextProperty =
            BindableProperty.Create(nameof(RightBadgeText), typeof(string), typeof(IconedEntryTimePicker), string.Empty,
                BindingMode.TwoWay);

        public string RightBadgeText
        {
            get => (string)GetValue(RightBadgeTextProperty);
            set => SetValue(RightBadgeTextProperty, value);
        }

        public static readonly BindableProperty RightBadgeColorProperty =
            BindableProperty.Create(nameof(RightBadgeColor), typeof(Color), typeof(IconedEntryTimePicker), Color.Transparent,
                BindingMode.OneWay);
        public Color RightBadgeColor
        {
            get => (Color)GetValue(RightBadgeColorProperty);
            set => SetValue(RightBadgeColorProperty, value);
        }

        public static readonly BindableProperty RightBadgeVisibleProperty =
            BindableProperty.Create(nameof(RightBadgeVisible), typeof(bool), typeof(IconedEntryTimePicker), false,
                BindingMode.OneWay);
        public bool RightBadgeVisible
        {
            get => (bool)GetValue(RightBadgeVisibleProperty);
            set => SetValue(RightBadgeVisibleProperty, value);
        }

        public static readonly BindableProperty HasFrameProperty =
            BindableProperty.Create(nameof(HasFrame), typeof(bool), typeof(IconedEntryTimePicker), false,
                BindingMode.OneWay);
        public bool HasFrame
        {
            get => (bool)GetValue(HasFrameProperty);
            set => SetValue(HasFrameProperty, value);
        }

        public static readonly BindableProperty MainFrameBorderColorProperty =
            BindableProperty.Create(nameof(MainFrameBorderColor), typeof(Color), typeof(IconedEntryTimePicker), Color.Transparent,
                BindingMode.OneWay);
        public Color MainFrameBorderColor
        {
            get => (Color)GetValue(MainFrameBorderColorProperty);
            set => SetValue(MainFrameBorderColorProperty, value);
        }

        public static readonly BindableProperty SubFrameBorderColorProperty =
            BindableProperty.Create(nameof(SubFrameBorderColor), typeof(Color), typeof(IconedEntryTimePicker), Color.Transparent,
                BindingMode.OneWay);
        public Color SubFrameBorderColor
        {
            get => (Color)GetValue(SubFrameBorderColorProperty);
            set => SetValue(SubFrameBorderColorProperty, value);
        }

        public static readonly BindableProperty FrameBGColorPropery =
            BindableProperty.Create(nameof(FrameBGColor), typeof(Color), typeof(IconedEntryTimePicker), Color.Transparent,
                BindingMode.OneWay);

        public Color FrameBGColor
        {
            get => (Color)GetValue(FrameBGColorPropery);
            set => SetValue(FrameBGColorPropery, value);
        }

        public static readonly BindableProperty ActiveBorderColorProperty =
            BindableProperty.Create(nameof(ActiveBorderColor), typeof(Color), typeof(IconedEntryTimePicker), Color.Transparent,
                BindingMode.OneWay);
        public Color ActiveBorderColor
        {
            get => (Color)GetValue(ActiveBorderColorProperty);
            set => SetValue(ActiveBorderColorProperty, value);
        }

        /// <summary>
        /// This is the only colour here whose default is not transparent.
        /// </summary>
        public static readonly BindableProperty ErrorBorderColorProperty =
            BindableProperty.Create(nameof(ErrorBorderColor), typeof(Color), typeof(IconedEntryTimePicker), Color.Red,
                BindingMode.OneWay);

        public Color ErrorBorderColor
        {
            get => (Color)GetValue(ErrorBorderColorProperty);
            set => SetValue(ErrorBorderColorProperty, value);
        }

        public static readonly BindableProperty RightIconTappedCommandProperty =
            BindableProperty.Create(nameof(RightIconTappedCommand), typeof(ICommand), typeof(IconedEntryTimePicker),
                null, BindingMode.OneWay);

        public ICommand RightIconTappedCommand
        {
            get => (ICommand)GetValue(RightIconTappedCommandProperty);
            set => SetValue(RightIconTappedCommandProperty, value);
        }

        public static readonly BindableProperty SubmitCommandProperty =
            BindableProperty.Create(nameof(SubmitCommand), typeof(ICommand),
                typeof(IconedEntryTimePicker), null, BindingMode.OneWay);

        public ICommand SubmitCommand
        {
            get => (ICommand)GetValue(SubmitCommandProperty);
            set => SetValue(SubmitCommandProperty, value);
        }

        public static readonly BindableProperty UnfocusedCommandProperty =
            BindableProperty.Create(nameof(UnfocusedCommand), typeof(ICommand),
                typeof(IconedEntryTimePicker), null, BindingMode.OneWay);

        public ICommand UnfocusedCommand
        {
            get => (ICommand)GetValue(UnfocusedCommandProperty);
            set => SetValue(UnfocusedCommandProperty, value);
        }

        /// <summary>
        /// This is a plain auto-property with no change notification, so the constructor raises
        /// PropertyChanged for it by hand after assigning it.
        /// </summary>
        public ICommand SubmitWraperCommand { get;  set; }
        /// <summary>
        /// This is the reentrancy guard for SubmitWraperCommand. It is true while the wrapper runs,
        /// so a nested execution returns at once.
        /// </summary>
        private bool _insubmit;
        /// <summary>
        /// True only while ShowTimePickerCommand seeds the hidden picker's Time.
        /// </summary>
        private bool _seedingPicker;

        public static readonly BindableProperty TextChangedCommandProperty =
            BindableProperty.Create(nameof(TextChangedCommand), typeof(ICommand),
                typeof(IconedEntryTimePicker), null, BindingMode.OneWay);

        public ICommand TextChangedCommand
        {
            get => (ICommand)GetValue(TextChangedCommandProperty);
            set => SetValue(TextChangedCommandProperty, value);
        }

        /// <summary>
        /// ShowTimePickerCommand reads this flag, and when it is true the picker is neither seeded
        /// nor opened.
        /// </summary>
        public static readonly BindableProperty IsReadonlyProperty =
            BindableProperty.Create(nameof(IsReadonly), typeof(bool),
                typeof(IconedEntryTimePicker), false, BindingMode.TwoWay);

        public static readonly BindableProperty IsReadonlyEntryProperty =
            BindableProperty.Create(nameof(IsReadonlyEntry), typeof(bool),
                typeof(IconedEntryTimePicker), false, BindingMode.TwoWay);

        public static readonly BindableProperty HasErrorProperty =
            BindableProperty.Create(nameof(HasError), typeof(bool),
                typeof(IconedEntryTimePicker), false, BindingMode.TwoWay);

        public static readonly BindableProperty ErrorMessageProperty =
            BindableProperty.Create(nameof(ErrorMessage), typeof(string),
                typeof(IconedEntryTimePicker), null, BindingMode.TwoWay);

        public static readonly BindableProperty IsRequiredProperty =
            BindableProperty.Create(nameof(IsRequired), typeof(bool),
                typeof(IconedEntryTimePicker), null, BindingMode.TwoWay);

        public static readonly BindableProperty MaskProperty =
            BindableProperty.Create(nameof(Mask), typeof(string),
                typeof(IconedEntryTimePicker), string.Empty, BindingMode.TwoWay);

        private static void OnIsReadonlyEntryChanged(BindableObject bindable, object oldValue, object newValue)
        {
            var control = bindable as IconedEntry;
            control.entryElement.IsReadOnly = (bool) newValue;
        }

        public bool IsReadonlyEntry
        {
            get => (bool) GetValue(IsReadonlyEntryProperty);
            set => SetValue(IsReadonlyEntryProperty, value);
        }

        public bool IsReadonly
        {
            get => (bool)GetValue(IsReadonlyProperty);
            set => SetValue(IsReadonlyProperty, value);
        }

        public bool HasError
        {
            get => (bool) GetValue(HasErrorProperty);
            set => SetValue(HasErrorProperty, value);
        }

        public string ErrorMessage
        {
            get => (string) GetValue(ErrorMessageProperty);
            set => SetValue(ErrorMessageProperty, value);
        }

        /// <summary>
        /// Time is nullable and null by default, which stands for no time yet. TimeChanged fires on
        /// every change, including changes a two-way binding makes through SetValue without using
        /// the CLR setter.
        /// </summary>
        public static readonly BindableProperty TimeProperty =
            BindableProperty.Create(nameof(Time), typeof(TimeSpan?), typeof(IconedEntryTimePicker), null, BindingMode.TwoWay, 
                propertyChanged:TimeChanged);

        /// <summary>
        /// The readable form goes straight into the inner entry, so the shown text follows Time
        /// even when a binding sets TimeProperty directly and Text is not touched.
        /// </summary>
        private static void TimeChanged(BindableObject bindable, object oldValue, object newValue)
        {
            var control = bindable as IconedEntryTimePicker;
            control.IconedEntry.Text = ((TimeSpan?)newValue).ToReadableString();
        }

        public TimeSpan? Time
        {
            get => (TimeSpan?) GetValue(TimeProperty);
            set
            {
                SetValue(TimeProperty, value);
                // Text is updated only when Time is set through this property, and that re-enters
                // TextChanged. Setting TimeProperty directly changes the entry through TimeChanged
                // but leaves Text as it was.
                Text = value.ToReadableString();
            }
        }

        public bool IsRequired
        {
            get => (bool) GetValue(IsRequiredProperty);
            set => SetValue(IsRequiredProperty, value);
        }

        public string Mask
        {
            get => (string) GetValue(MaskProperty);
            set => SetValue(MaskProperty, value);
        }
        public IconedEntryTimePicker()
        {
            _insubmit = false;
            // InitializeComponent creates timePicker and IconedEntry, so everything below that
            // uses them must come after this call.
            InitializeComponent();
            ShowTimePickerCommand = new Command(() =>
            {
                // A read-only control ignores the request to open the picker.
                if (IsReadonly)
                    return;
                // The format is set on every opening, so the picker shows 24-hour hours and
                // minutes, and any seconds in Time are not displayed.
                timePicker.Format="HH:mm";
                // The flag makes OnTimePickerPropertyChanged ignore the assignment below instead
                // of treating it as a user pick. The finally clears it even if the assignment
                // throws, since otherwise later real picks would be dropped.
                _seedingPicker = true;
                try
                {
                    // A null Time opens the picker at TimeSpan.Zero, which shows as 00:00.
                    timePicker.Time = Time.GetValueOrDefault();
                }
                finally
                {
                    _seedingPicker = false;
                }
                // Focus is called last, after seeding, so the picker opens already showing the
                // current Time.
                timePicker.Focus();
            });
            
            SubmitWraperCommand = new Command(() =>
            {
                // A nested call made while a submit is already running does nothing.
                if (_insubmit) return;
                try
                {
                    _insubmit = true;
                    // This is a lenient parse in the current culture, unlike the exact hh:mm:ss
                    // parse in TextChanged. For example, "07:05" gives 7 h 5 min here. If parsing
                    // fails, Time keeps its value and SubmitCommand still runs.
                    if (TimeSpan.TryParse(Text, out var t))
                        Time = t;
                    // SubmitCommand may be unbound, and its CanExecute is not checked before
                    // Execute.
                    SubmitCommand?.Execute(null);
                }
                finally
                {
                    // The flag is cleared in finally so that an exception from SubmitCommand does
                    // not leave every later submit blocked.
                    _insubmit = false;
                }
            });
            // Bindings to SubmitWraperCommand were created during InitializeComponent while it was
            // still null, and without this notification they would keep that null.
            OnPropertyChanged(nameof(SubmitWraperCommand));
            
            // The TimeValidator joins the inner entry's validation rules, and that rule alone
            // decides what counts as a valid time.
            this.IconedEntry.ValidationRules.Add(new TimeValidator());
        }

        /// <summary>
        /// The hidden TimePicker reports the user's choice only through its property-changed event.
        /// Any change to its Time, other than seeding, is copied into Time and submitted straight away.
        /// </summary>
        private void OnTimePickerPropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            // Only Time changes count. Other picker properties, such as the Format set in
            // ShowTimePickerCommand, also raise this event and are filtered out by the name check.
            if (e.PropertyName == nameof(TimePicker.Time) && !_seedingPicker)
            {
                // The picker's Time is not nullable, so after a pick Time is never null, and the
                // Time setter also rewrites Text.
                Time = timePicker.Time;
                // Seeding by ShowTimePickerCommand before opening is skipped above, so a submit
                // happens only when the user picks a time.
                SubmitWraperCommand?.Execute(null);
            }
        }
    }
}
