/*
 * Wraps an IconedEntry text field and a DatePicker into one date input whose nullable Date is kept
 * in step with text in the invariant dd.MM.yyyy format. Setting Date writes the formatted string
 * into the entry and into Text, and a Text change that parses exactly turns back into Date, so the
 * two settle after one round trip. ShowDatePickerCommand seeds the picker from Date and focuses
 * it, and a picker date change flows back through OnDatePickerPropertyChanged into Date and then
 * SubmitWraperCommand. That command runs SubmitCommand and re-reads Text when the entry's
 * validation passes, and it shares the _insubmit flag with ShowDatePickerCommand so that seeding
 * the picker is not treated as a submit. Most other bindable properties hold icon, badge, frame,
 * colour and command settings that this class only stores.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Windows.Input;
using Xamarin.Forms;
using Xamarin.Forms.Internals;
using Xamarin.Forms.Xaml;
using Application = Xamarin.Forms.Application;
using Color = Xamarin.Forms.Color;

namespace belnetor.Mde.Next.Controls
{

    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class IconedEntryDatePicker
    {



        /// <summary>
        /// Backing field for the command that opens the picker; it is assigned once in the
        /// constructor.
        /// </summary>
        private ICommand _showDatePickerCommand;

        public ICommand ShowDatePickerCommand
        {
            get => _showDatePickerCommand;
            // The setter raises a property change because the command is assigned after
            // InitializeComponent, so bindings created during InitializeComponent would otherwise
            // keep reading null.
            set
            {
                _showDatePickerCommand = value;
                OnPropertyChanged(nameof(ShowDatePickerCommand));
            }
        }

        /// <summary>
        /// Returns the inner entry's own rule list rather than a copy, so rules added here reach
        /// the entry directly; the constructor has already appended a DateValidator, and any rules
        /// a caller adds come after it.
        /// </summary>
        public List<IValidationRule> ValidationRules => IconedEntry.ValidationRules;
        


        /// <summary>
        /// Two-way text of the date; each change goes through TextChanged, which turns text
        /// matching dd.MM.yyyy exactly back into Date and ignores anything else.
        /// </summary>
        public static readonly BindableProperty TextProperty =
            BindableProperty.Create(nameof(Text), typeof(string), typeof(IconedEntryDatePicker),
                string.Empty,
                BindingMode.TwoWay, propertyChanged: TextChanged);
        public string Text
        {
            get => (string)GetValue(TextProperty);
            set => SetValue(TextProperty, value);
        }

        public static readonly BindableProperty ValueProperty =
            BindableProperty.Create(nameof(Value), typeof(string), typeof(IconedEntryDatePicker),
                string.Empty,
                BindingMode.TwoWay);
        public string Value
        {
            get => (string)GetValue(ValueProperty);
            set => SetValue(ValueProperty, value);
        }

        public static readonly BindableProperty TitleProperty =
            BindableProperty.Create(nameof(Title), typeof(string), typeof(IconedEntryDatePicker),
                string.Empty,
                BindingMode.TwoWay);
        public string Title
        {
            get => (string)GetValue(TitleProperty);
            set => SetValue(TitleProperty, value);
        }

        public static readonly BindableProperty IsPasswordProperty =
            BindableProperty.Create(nameof(IsPassword), typeof(bool), typeof(IconedEntryDatePicker),
                false,
                BindingMode.OneWay);
        public bool IsPassword
        {
            get { return (bool)GetValue(IsPasswordProperty); }
            set { SetValue(IsPasswordProperty, value); }
        }

        /// <summary>
        /// The coerce callback maps a null assignment to Keyboard.Default, so the getter's cast
        /// never returns null.
        /// </summary>
        public static readonly BindableProperty KeyboardProperty =
            BindableProperty.Create(nameof(Keyboard), typeof(Keyboard), typeof(IconedEntryDatePicker),
                Keyboard.Default,
                BindingMode.OneWay, coerceValue:  (o,v) => v == null ? Keyboard.Default : (Keyboard) v );
        public Keyboard Keyboard
        {
            get { return (Keyboard)GetValue(KeyboardProperty); }
            set { SetValue(KeyboardProperty, value); }
        }

        public static readonly BindableProperty ReturnTypeProperty =
            BindableProperty.Create(nameof(ReturnType), typeof(ReturnType), typeof(IconedEntryDatePicker),
                ReturnType.Default,
                BindingMode.OneWay);
        public ReturnType ReturnType
        {
            get => (ReturnType)GetValue(ReturnTypeProperty);
            set => SetValue(ReturnTypeProperty, value);
        }

        public static readonly BindableProperty LeftIconCodeProperty =
            BindableProperty.Create(nameof(LeftIconCode), typeof(string), typeof(IconedEntryDatePicker),
                string.Empty,
                BindingMode.OneWay);
        public string LeftIconCode
        {
            get => (string)GetValue(LeftIconCodeProperty);
            set => SetValue(LeftIconCodeProperty, value);
        }

        public static readonly BindableProperty RightIconCodeProperty =
            BindableProperty.Create(nameof(RightIconCode), typeof(string), typeof(IconedEntryDatePicker),
                string.Empty,
                BindingMode.OneWay);
        public string RightIconCode
        {
            get => (string)GetValue(RightIconCodeProperty);
            set => SetValue(RightIconCodeProperty, value);
        }

        public static readonly BindableProperty RightIconVisibleProperty =
            BindableProperty.Create(nameof(RightIconVisible), typeof(bool), typeof(IconedEntryDatePicker),
                false,
                BindingMode.OneWay);
        public bool RightIconVisible
        {
            get => (bool)GetValue(RightIconVisibleProperty);
            set => SetValue(RightIconVisibleProperty, value);
        }

        public static readonly BindableProperty RightBadgeTitleProperty =
            BindableProperty.Create(nameof(RightBadgeTitle), typeof(string), typeof(IconedEntryDatePicker), string.Empty,
                BindingMode.OneWay);
        public string RightBadgeTitle
        {
            get => (string)GetValue(RightBadgeTitleProperty);
            set => SetValue(RightBadgeTitleProperty, value);
        }

        public static readonly BindableProperty RightBadgeTextProperty =
            BindableProperty.Create(nameof(RightBadgeText), typeof(string), typeof(IconedEntryDatePicker), string.Empty, BindingMode.TwoWay);
        public string RightBadgeText
        {
            get => (string)GetValue(RightBadgeTextProperty);
            set => SetValue(RightBadgeTextProperty, value);
        }

        public static readonly BindableProperty RightBadgeColorProperty =
            BindableProperty.Create(nameof(RightBadgeColor), typeof(Color), typeof(IconedEntryDatePicker), Color.Transparent, BindingMode.OneWay);
        public Color RightBadgeColor
        {
            get => (Color)GetValue(RightBadgeColorProperty);
            set => SetValue(RightBadgeColorProperty, value);
        }

        public static readonly BindableProperty RightBadgeVisibleProperty =
            BindableProperty.Create(nameof(RightBadgeVisible), typeof(bool), typeof(IconedEntryDatePicker), false, BindingMode.OneWay);
        public bool RightBadgeVisible
        {
            get => (bool)GetValue(RightBadgeVisibleProperty);
            set => SetValue(RightBadgeVisibleProperty, value);
        }

        public static readonly BindableProperty HasFrameProperty =
            BindableProperty.Create(nameof(HasFrame), typeof(bool), typeof(IconedEntryDatePicker), false,
                BindingMode.OneWay);
        public bool HasFrame
        {
            get => (bool)GetValue(HasFrameProperty);
            set => SetValue(HasFrameProperty, value);
        }

        public static readonly BindableProperty MainFrameBorderColorProperty =
            BindableProperty.Create(nameof(MainFrameBorderColor), typeof(Color), typeof(IconedEntryDatePicker),
                Color.Transparent,
                BindingMode.OneWay);
        public Color MainFrameBorderColor
        {
            get => (Color)GetValue(MainFrameBorderColorProperty);
            set => SetValue(MainFrameBorderColorProperty, value);
        }

        public static readonly BindableProperty SubFrameBorderColorProperty =
            BindableProperty.Create(nameof(SubFrameBorderColor), typeof(Color), typeof(IconedEntryDatePicker),
                Color.Transparent,
                BindingMode.OneWay);
        public Color SubFrameBorderColor
        {
            get => (Color)GetValue(SubFrameBorderColorProperty);
            set => SetValue(SubFrameBorderColorProperty, value);
        }

        public static readonly BindableProperty FrameBGColorPropery =
            BindableProperty.Create(nameof(FrameBGColor), typeof(Color), typeof(IconedEntryDatePicker),
                Color.Transparent,
                BindingMode.OneWay);
        public Color FrameBGColor
        {
            get => (Color)GetValue(FrameBGColorPropery);
            set => SetValue(FrameBGColorPropery, value);
        }

        public static readonly BindableProperty ActiveBorderColorProperty =
            BindableProperty.Create(nameof(ActiveBorderColor), typeof(Color), typeof(IconedEntryDatePicker),
                Color.Transparent,
                BindingMode.OneWay);
        public Color ActiveBorderColor
        {
            get => (Color)GetValue(ActiveBorderColorProperty);
            set => SetValue(ActiveBorderColorProperty, value);
        }

        /// <summary>
        /// Unlike the other colour properties, which default to Transparent, the error border
        /// defaults to Red so that an error shows without extra setup.
        /// </summary>
        public static readonly BindableProperty ErrorBorderColorProperty =
            BindableProperty.Create(nameof(ErrorBorderColor), typeof(Color), typeof(IconedEntryDatePicker),
                Color.Red,
                BindingMode.OneWay);
        public Color ErrorBorderColor
        {
            get => (Color)GetValue(ErrorBorderColorProperty);
            set => SetValue(ErrorBorderColorProperty, value);
        }

        public static readonly BindableProperty RightIconTappedCommandProperty =
            BindableProperty.Create(nameof(RightIconTappedCommand), typeof(ICommand), typeof(IconedEntryDatePicker),
                null,
                BindingMode.OneWay);
        public ICommand RightIconTappedCommand
        {
            get => (ICommand)GetValue(RightIconTappedCommandProperty);
            set => SetValue(RightIconTappedCommandProperty, value);
        }

        public static readonly BindableProperty SubmitCommandProperty =
            BindableProperty.Create(nameof(SubmitCommand), typeof(ICommand), typeof(IconedEntryDatePicker),
                null,
                BindingMode.OneWay);
        public ICommand SubmitCommand
        {
            get => (ICommand)GetValue(SubmitCommandProperty);
            set => SetValue(SubmitCommandProperty, value);
        }

        public static readonly BindableProperty UnfocusedCommandProperty =
            BindableProperty.Create(nameof(UnfocusedCommand), typeof(ICommand), typeof(IconedEntryDatePicker),
                null,
                BindingMode.OneWay);
        public ICommand UnfocusedCommand
        {
            get => (ICommand)GetValue(UnfocusedCommandProperty);
            set => SetValue(UnfocusedCommandProperty, value);
        }

        /// <summary>
        /// A plain auto-property with no change notification, so the constructor raises the
        /// property change by hand after it is assigned.
        /// </summary>
        public ICommand SubmitWraperCommand { get; set; }

        public static readonly BindableProperty TextChangedCommandProperty =
            BindableProperty.Create(nameof(TextChangedCommand), typeof(ICommand), typeof(IconedEntryDatePicker),
                null,
                BindingMode.OneWay);
        public ICommand TextChangedCommand
        {
            get => (ICommand)GetValue(TextChangedCommandProperty);
            set => SetValue(TextChangedCommandProperty, value);
        }

        public static readonly BindableProperty IsReadonlyProperty =
            BindableProperty.Create(nameof(IsReadonly), typeof(bool), typeof(IconedEntryDatePicker), false,
                BindingMode.TwoWay);
        public bool IsReadonly
        {
            get
            {
                return (bool)GetValue(IsReadonlyProperty);
            }
            set
            {
                SetValue(IsReadonlyProperty, value);
            }
        }

        public static readonly BindableProperty IsReadonlyEntryProperty =
            BindableProperty.Create(nameof(IsReadonlyEntry), typeof(bool), typeof(IconedEntryDatePicker), false,
                BindingMode.TwoWay);
        public bool IsReadonlyEntry
        {
            get => (bool)GetValue(IsReadonlyEntryProperty);
            set => SetValue(IsReadonlyEntryProperty, value);
        }

        /// <summary>
        /// This HasError belongs to the wrapper and is separate from IconedEntry.HasError, which is
        /// the flag SubmitWraperCommand checks before it accepts Text.
        /// </summary>
        public bool HasError
        {
            get
            {
                return (bool)GetValue(HasErrorProperty);
            }
            set
            {
                SetValue(HasErrorProperty, value);
            }
        }
        public static readonly BindableProperty HasErrorProperty =
            BindableProperty.Create(nameof(HasError), typeof(bool), typeof(IconedEntryDatePicker), false,
                BindingMode.TwoWay);

        public string ErrorMessage
        {
            get
            {
                return (string)GetValue(ErrorMessageProperty);
            }
            set
            {
                SetValue(ErrorMessageProperty, value);
            }
        }
        public static readonly BindableProperty ErrorMessageProperty =
            BindableProperty.Create(nameof(ErrorMessage), typeof(string), typeof(IconedEntryDatePicker), null,
                BindingMode.TwoWay);

        public static readonly BindableProperty IsRequiredProperty =
            BindableProperty.Create(nameof(IsRequired), typeof(bool), typeof(IconedEntryDatePicker), null,
                BindingMode.TwoWay);
        public bool IsRequired
        {
            get => (bool)GetValue(IsRequiredProperty);
            set => SetValue(IsRequiredProperty, value);
        }

        public static readonly BindableProperty MaskProperty =
            BindableProperty.Create(nameof(Mask), typeof(string), typeof(IconedEntryDatePicker), string.Empty,
                BindingMode.TwoWay);
        public string Mask
        {
            get => (string)GetValue(MaskProperty);
            set => SetValue(MaskProperty, value);
        }

        // Date
        public static readonly BindableProperty DateProperty =
            BindableProperty.Create(nameof(Date), typeof(DateTime?), typeof(IconedEntryDatePicker),
                default(DateTime?), BindingMode.TwoWay, propertyChanged: DateChanged);
        /// <summary>
        /// Runs only when the stored value actually changes, because BindableProperty skips
        /// callbacks for equal values. It writes the formatted date straight into the inner entry,
        /// and a null date sets the entry text to null. A binding that sets DateProperty calls
        /// SetValue directly and bypasses the Date setter, so on that path only the entry text is
        /// refreshed and Text is left as it was.
        /// </summary>
        static void DateChanged(BindableObject bindable, object oldValue, object newValue)
        {
            var control = (IconedEntryDatePicker)bindable;
            control.IconedEntry.Text = ((DateTime?)newValue)?.ToString("dd.MM.yyyy", CultureInfo.InvariantCulture);
        }

        /// <summary>
        /// Setting Date through this setter updates both the entry, via DateChanged, and Text. The
        /// Text change parses back into Date, which ends the loop because the values match. If the
        /// value carries a time of day, the round trip through the date-only string resets Date to
        /// midnight of the same day.
        /// </summary>
        public DateTime? Date
        {
            get => (DateTime?)GetValue(DateProperty);
            set
            {
                SetValue(DateProperty, value);
                Text = value?.ToString("dd.MM.yyyy", CultureInfo.InvariantCulture);
            }
        }

        /// <summary>
        /// Exposes the inner IconedEntry so callers can reach its members that this wrapper does
        /// not forward.
        /// </summary>
        public IconedEntry Entry => IconedEntry;

        public IconedEntryDatePicker()
        {
            // InitializeComponent must run first, because the commands and the DateValidator
            // registration below all use the named IconedEntry and datePicker elements it creates.
            InitializeComponent();

            ShowDatePickerCommand = new Command(() =>
            {
                // A read-only control never opens the picker, and an empty Date stays empty.
                if (IsReadonly)
                {
                    return;
                }

                // An empty Date is seeded with today, which also fills the entry text through
                // DateChanged before the picker is shown.
                if (!Date.HasValue)
                {
                    Date = DateTime.Today;
                }

                // Raising _insubmit while the picker's date is assigned makes the resulting
                // property change reach SubmitWraperCommand while the flag is set, so it returns
                // at once. Opening the picker therefore never fires SubmitCommand, and the finally
                // block clears the flag even if the assignment throws.
                _insubmit = true;
                try
                {
                    // GetValueOrDefault cannot fall back here, because Date was given a value
                    // above.
                    datePicker.Date = this.Date.GetValueOrDefault();
                }
                finally
                {
                    _insubmit = false;
                }
                // Focus is called after the flag is cleared, so a date the user later picks goes
                // through the full submit path.
                datePicker.Focus();
            });

            // Wraps SubmitCommand with a re-entry guard; any call made while _insubmit is set,
            // whether nested or during picker seeding, does nothing.
            SubmitWraperCommand = new Command(() =>
            {
                if (_insubmit)
                {
                    return;
                }

                try
                {
                    _insubmit = true;

                    // SubmitCommand runs before Text is re-parsed, so at that moment it sees Date
                    // as it stood before the parse below.
                    SubmitCommand?.Execute(null);
                    // This uses the same exact invariant format as TextChanged. Date is
                    // only taken when the entry's validation reports no error and the text is
                    // non-empty.
                    if (!IconedEntry.HasError && !string.IsNullOrEmpty(Text) && DateTime.TryParseExact(Text, "dd.MM.yyyy", CultureInfo.InvariantCulture, DateTimeStyles.None, out var date))
                    {
                        // Assigning through the setter also rewrites Text and the entry text in
                        // the canonical format.
                        Date = date;
                    }
                }
                finally
                {
                    // Clearing the flag in finally keeps the control usable after SubmitCommand
                    // throws; otherwise every later submit would be ignored.
                    _insubmit = false;
                }
            });

            // Notifies bindings created by InitializeComponent, which read SubmitWraperCommand
            // while it was still null.
            OnPropertyChanged(nameof(SubmitWraperCommand));
            // Adds date-format validation on top of whatever rules the entry already has, and its
            // result feeds the IconedEntry.HasError check in the submit wrapper.
            IconedEntry.ValidationRules.Add(new DateValidator());
        }

        /// <summary>
        /// Shared by ShowDatePickerCommand and SubmitWraperCommand; while it is true,
        /// SubmitWraperCommand returns without running SubmitCommand.
        /// </summary>
        private bool _insubmit;

        /// <summary>
        /// Ignores every picker property except Date. A date change is copied into Date first and
        /// the submit wrapper runs after, so SubmitCommand sees the picked date; when
        /// ShowDatePickerCommand is seeding, the copy still happens but the wrapper is skipped.
        /// </summary>
        void OnDatePickerPropertyChanged(object sender, System.ComponentModel.PropertyChangedEventArgs e)
        {
            if (e.PropertyName == nameof(DatePicker.Date))
            {
                this.Date = this.datePicker.Date;
                SubmitWraperCommand?.Execute(null);
            }

        }

        /// <summary>
        /// Changes Date only on an exact dd.MM.yyyy match under the invariant culture, so a null,
        /// empty or partly typed string, or a day or month without its leading zero, leaves Date
        /// unchanged. Clearing the text therefore never clears Date.
        /// </summary>
        private static void  TextChanged(BindableObject bindable, object oldValue, object newValue)
        {
            var control = (IconedEntryDatePicker)bindable;
            var value = (string)newValue;
            if (DateTime.TryParseExact(value, "dd.MM.yyyy", CultureInfo.InvariantCulture, DateTimeStyles.None, out var date))
            {
                control.Date = date;
            }
        }
    }
}
