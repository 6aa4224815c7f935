/*
 * Shows a popup that collects a text value, a nullable integer and a checkbox, and returns them to
 * the caller as one UserInputPopUpValues. The caller sets the visibility flags and titles, shows
 * the page and awaits GetResult. The OK command packs the current inputs into a result and
 * completes Reply, and the Cancel command completes it with null. Because both use TrySetResult,
 * only the first completion counts.
 */
using System;
using System.Threading.Tasks;
using System.Windows.Input;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace belnetor.Mde.Next.Views
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class UserInputPopUpPage : Rg.Plugins.Popup.Pages.PopupPage
    {
        /// <summary>
        /// These four are bindable properties (defaults false or null), unlike the plain properties
        /// below, which raise OnPropertyChanged by hand from their setters.
        /// </summary>
        public static readonly BindableProperty LeftIconVisibleProperty =
            BindableProperty.Create("LeftIconVisible", typeof(bool), typeof(UserInputPopUpPage), false);

        public static readonly BindableProperty TextEntryTitleProperty =
            BindableProperty.Create("TextEntryTitle", typeof(string), typeof(UserInputPopUpPage), null);

        public static readonly BindableProperty AnzahlEntryTitleProperty =
            BindableProperty.Create("AnzahlEntryTitle", typeof(string), typeof(UserInputPopUpPage), null);

        public static readonly BindableProperty CheckboxEntryTitleProperty =
            BindableProperty.Create("CheckboxEntryTitle", typeof(string), typeof(UserInputPopUpPage), null);

        private string _message;
        public string Message
        {
            get { return _message; }
            set { _message = value; OnPropertyChanged(); }
        }

        private ICommand _okCommand;
        public ICommand OKCommand
        {
            get { return _okCommand; }
            set { _okCommand = value; OnPropertyChanged(); }
        }

        private ICommand _cancelCommand;
        public ICommand CancelCommand
        {
            get { return _cancelCommand; }
            set { _cancelCommand = value; OnPropertyChanged(); }
        }

        private string _text;
        public string Text
        {
            get { return _text; }
            set { _text = value; OnPropertyChanged(); }
        }

        /// <summary>
        /// Nullable so the field can be empty. OK turns null into 0, so an empty field and a typed
        /// 0 give the same ValueInteger.
        /// </summary>
        private int? _anzahl;
        public int? Anzahl
        {
            get { return _anzahl; }
            set { _anzahl = value; OnPropertyChanged(); }
        }


        private bool _checkbox;
        public bool Checkbox
        {
            get { return _checkbox; }
            set { _checkbox = value; OnPropertyChanged(); }
        }


        /// <summary>
        /// The visibility flags should be set before the page appears, because OnAppearing reads
        /// them to decide which entry gets focus.
        /// </summary>
        private bool _textEntryVisible;
        public bool TextEntryVisible
        {
            get { return _textEntryVisible; }
            set { _textEntryVisible = value; OnPropertyChanged(); }
        }


        private bool _anzahlEntryVisible;
        public bool AnzahlEntryVisible
        {
            get { return _anzahlEntryVisible; }
            set { _anzahlEntryVisible = value; OnPropertyChanged(); }
        }

        private bool _checkboxEntryVisible;
        public bool CheckboxEntryVisible
        {
            get { return _checkboxEntryVisible; }
            set { _checkboxEntryVisible = value; OnPropertyChanged(); }
        }

        public bool LeftIconVisible
        {
            get => (bool)GetValue(LeftIconVisibleProperty);
            set => SetValue(LeftIconVisibleProperty, value);
        }

        public string TextEntryTitle
        {
            get => (string)GetValue(TextEntryTitleProperty);
            set => SetValue(TextEntryTitleProperty, value);
        }

        public string AnzahlEntryTitle
        {
            get => (string)GetValue(AnzahlEntryTitleProperty);
            set => SetValue(AnzahlEntryTitleProperty, value);
        }

        public string CheckboxEntryTitle
        {
            get => (string)GetValue(CheckboxEntryTitleProperty);
            set => SetValue(CheckboxEntryTitleProperty, value);
        }

        /// <summary>
        /// One completion source per page. TrySetResult lets only the first of OK or Cancel set the
        /// result, and later presses do nothing.
        /// </summary>
        public TaskCompletionSource<UserInputPopUpValues> Reply { get; set; } = new TaskCompletionSource<UserInputPopUpValues>();

        public UserInputPopUpPage(string message)
        {
            InitializeComponent();

            Message = message;

            OKCommand = new Command(() =>
            {
                // While the entry reports an error, OK returns without completing Reply, so the
                // awaiting caller keeps waiting and the popup stays open.
                if(AnzahlEntry.HasError)
                    return;

                // ValueString is passed as is and may be null. ValueBool is true only when the
                // checkbox is both visible and checked, so a hidden checkbox always gives false.
                var input = new UserInputPopUpValues
                {
                    ValueInteger = Anzahl ?? 0,
                    ValueString = Text,
                    ValueBool = (CheckboxEntryVisible && Checkbox)
                };
                Reply.TrySetResult(input);
            });
            // A null result, not an empty UserInputPopUpValues, tells the caller that the input
            // was cancelled.
            CancelCommand = new Command(() => Reply.TrySetResult(null));

            AnzahlEntry.ValidationRules.Add(new IntValidator());
        }

        protected override void OnAppearing()
        {
            base.OnAppearing();

            // When both entries are visible, AnzahlEntry is focused last and keeps the focus.
            if (TextEntryVisible)
                TextEntry.Focus();
            if (AnzahlEntryVisible)
                AnzahlEntry.Focus();

            // Focus is requested again 100 ms later on the main thread, after the popup has
            // started to show, in the same order as above.
            this.Dispatcher.BeginInvokeOnMainThread(async () =>
            {
                await Task.Delay(100);
                if (TextEntryVisible)
                {
                    TextEntry.Focus();
                }
                if (AnzahlEntryVisible)
                {
                    AnzahlEntry.Focus();
                }
            });
        }

        /// <summary>
        /// Only returns the task. Nothing here closes the popup, so the caller must dismiss it
        /// after the result arrives.
        /// </summary>
        public Task<UserInputPopUpValues> GetResult()
        {
            return Reply.Task;
        }
    }
}
