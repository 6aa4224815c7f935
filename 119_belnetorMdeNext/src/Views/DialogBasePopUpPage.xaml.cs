/*
 * Defines the abstract base for popup dialog pages. Bindable properties describe three buttons
 * (yes, no and cancel) by fill, text color, border color, icon, caption and command, plus a
 * message and a view slot for extra actions. The constructor loads the XAML and stops background
 * taps from closing the page. Each time the page appears, it copies Message into the label, runs
 * the OnApearing hook, creates a fresh Reply and briefly focuses FocusTrap. Callers await
 * GetResult, whose task finishes only when something sets a result on Reply.
 */
using belnetor.Mde.Next.Controls;
using System;
using System.Threading.Tasks;
using System.Windows.Input;
using Rg.Plugins.Popup.Contracts;
using Rg.Plugins.Popup.Services;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

using belnetor.Mde.Next.Resources;


namespace belnetor.Mde.Next.Views
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public abstract partial class DialogBasePopUpPage : Rg.Plugins.Popup.Pages.PopupPage
    {

        /// <summary>
        /// The default text is read from AppResources once, when the static field is initialized,
        /// so a later change of culture does not alter this default.
        /// </summary>
        public static readonly BindableProperty MessageProperty = BindableProperty.Create(nameof(Message),typeof(string),typeof(DialogBasePopUp),AppResources.AreYouSure);
        public string Message
        {
            get { return (string)GetValue(MessageProperty); }
            set { SetValue(MessageProperty, value); }
        }

        /// <summary>
        /// The default is read from the application's resource dictionary when the type's static
        /// fields initialize. Application.Current must already exist and hold a Color under
        /// "Interactive" before any dialog is created. The same lookup backs the No and Cancel fill
        /// and border defaults.
        /// </summary>
        public static readonly BindableProperty YesColorProperty = BindableProperty.Create(nameof(YesColor), typeof(Color), typeof(DialogBasePopUp), (Color)Application.Current.Resources["Interactive"]);
        public Color YesColor
        {
            get { return (Color)GetValue(YesColorProperty); }
            set { SetValue(YesColorProperty, value); }
        }

        public static readonly BindableProperty YesBorderColorProperty = BindableProperty.Create(nameof(YesBorderColor), typeof(Color), typeof(DialogBasePopUp), (Color)Application.Current.Resources["Interactive"]);
        public Color YesBorderColor
        {
            get { return (Color)GetValue(YesBorderColorProperty); }
            set { SetValue(YesBorderColorProperty, value); }
        }

        /// <summary>
        /// Text on each button defaults to white, while fill and border share the Interactive
        /// resource.
        /// </summary>
        public static readonly BindableProperty YesTextColorProperty = BindableProperty.Create(nameof(YesTextColor), typeof(Color), typeof(DialogBasePopUp), Color.White);
        public Color YesTextColor
        {
            get { return (Color)GetValue(YesTextColorProperty); }
            set { SetValue(YesTextColorProperty, value); }
        }

        /// <summary>
        /// There is no default value, so the icon is null unless a caller or binding sets it.
        /// </summary>
        public static readonly BindableProperty YesIconProperty = BindableProperty.Create(nameof(YesIcon),typeof(string),typeof(DialogBasePopUp));
        public string YesIcon
        {
            get { return (string)GetValue(YesIconProperty); }
            set { SetValue(YesIconProperty, value); }
        }


        public static readonly BindableProperty YesCaptionProperty = BindableProperty.Create(nameof(YesCaption),typeof(string),typeof(DialogBasePopUp),AppResources.DialogYes);
        public string YesCaption
        {
            get { return (string)GetValue(YesCaptionProperty); }
            set { SetValue(YesCaptionProperty, value); }
        }

        /// <summary>
        /// There is no default command, so the property stays null until a caller or binding
        /// supplies one.
        /// </summary>
        public static readonly BindableProperty YesCommandProperty = BindableProperty.Create(nameof(YesCommand), typeof(ICommand), typeof(DialogBasePopUp));
        public ICommand YesCommand
        {
            get { return (ICommand)GetValue(YesCommandProperty); }
            set { SetValue(YesCommandProperty, value); }
        }

        public static readonly BindableProperty NoColorProperty = BindableProperty.Create(nameof(NoColor), typeof(Color), typeof(DialogBasePopUp), (Color)Application.Current.Resources["Interactive"]);
        public Color NoColor
        {
            get { return (Color)GetValue(NoColorProperty); }
            set { SetValue(NoColorProperty, value); }
        }

        public static readonly BindableProperty NoTextColorProperty = BindableProperty.Create(nameof(NoTextColor), typeof(Color), typeof(DialogBasePopUp), Color.White);
        public Color NoTextColor
        {
            get { return (Color)GetValue(NoTextColorProperty); }
            set { SetValue(NoTextColorProperty, value); }
        }

        public static readonly BindableProperty NoBorderColorProperty = BindableProperty.Create(nameof(NoBorderColor), typeof(Color), typeof(DialogBasePopUp), (Color)Application.Current.Resources["Interactive"]);
        public Color NoBorderColor
        {
            get { return (Color)GetValue(NoBorderColorProperty); }
            set { SetValue(NoBorderColorProperty, value); }
        }

        public static readonly BindableProperty NoIconProperty = BindableProperty.Create(nameof(NoIcon),typeof(string),typeof(DialogBasePopUp));
        public string NoIcon
        {
            get { return (string)GetValue(NoIconProperty); }
            set { SetValue(NoIconProperty, value); }
        }

        public static readonly BindableProperty NoCaptionProperty = BindableProperty.Create(nameof(NoCaption),typeof(string),typeof(DialogBasePopUp),AppResources.DialogNo);
        public string NoCaption
        {
            get { return (string)GetValue(NoCaptionProperty); }
            set { SetValue(NoCaptionProperty, value); }
        }

        public static readonly BindableProperty NoCommandProperty = BindableProperty.Create(nameof(NoCommand), typeof(ICommand), typeof(DialogBasePopUp));
        public ICommand NoCommand
        {
            get { return (ICommand)GetValue(NoCommandProperty); }
            set { SetValue(NoCommandProperty, value); }
        }

        public static readonly BindableProperty CancelColorProperty = BindableProperty.Create(nameof(CancelColor), typeof(Color), typeof(DialogBasePopUp), (Color)Application.Current.Resources["Interactive"]);
        public Color CancelColor
        {
            get { return (Color)GetValue(CancelColorProperty); }
            set { SetValue(CancelColorProperty, value); }
        }

        public static readonly BindableProperty CancelTextColorProperty = BindableProperty.Create(nameof(CancelTextColor), typeof(Color), typeof(DialogBasePopUp), Color.White);
        public Color CancelTextColor
        {
            get { return (Color)GetValue(CancelTextColorProperty); }
            set { SetValue(CancelTextColorProperty, value); }
        }

        public static readonly BindableProperty CancelBorderColorProperty = BindableProperty.Create(nameof(CancelBorderColor), typeof(Color), typeof(DialogBasePopUp), (Color)Application.Current.Resources["Interactive"]);
        public Color CancelBorderColor
        {
            get { return (Color)GetValue(CancelBorderColorProperty); }
            set { SetValue(CancelBorderColorProperty, value); }
        }

        public static readonly BindableProperty CancelIconProperty = BindableProperty.Create(nameof(CancelIcon),typeof(string),typeof(DialogBasePopUp));
        public string CancelIcon
        {
            get { return (string)GetValue(CancelIconProperty); }
            set { SetValue(CancelIconProperty, value); }
        }

        public static readonly BindableProperty CancelCaptionProperty = BindableProperty.Create(nameof(CancelCaption),typeof(string),typeof(DialogBasePopUp),AppResources.Cancel);
        public string CancelCaption
        {
            get { return (string)GetValue(CancelCaptionProperty); }
            set { SetValue(CancelCaptionProperty, value); }
        }

        public static readonly BindableProperty CancelCommandProperty = BindableProperty.Create(nameof(CancelCommand), typeof(ICommand), typeof(DialogBasePopUp));
        public ICommand CancelCommand
        {
            get { return (ICommand)GetValue(CancelCommandProperty); }
            set { SetValue(CancelCommandProperty, value); }
        }

        /// <summary>
        /// Holds an optional view for extra actions. It defaults to null and binds one way, from
        /// source to target.
        /// </summary>
        public static readonly BindableProperty ActionsPlaceHolderProperty = BindableProperty.Create(nameof(ActionsPlaceHolder), typeof(View), typeof(DialogBasePopUpPage),null,BindingMode.OneWay);
        public View ActionsPlaceHolder
        {
            get { return (View)GetValue(ActionsPlaceHolderProperty); }
            set { SetValue(ActionsPlaceHolderProperty, value); }
        }

        /// <summary>
        /// Subclasses may assign this hook. OnAppearing invokes it after the message is copied and
        /// before Reply is replaced, so the hook still sees the previous Reply, or null on the
        /// first showing.
        /// </summary>
        protected Action OnApearing;
        /// <summary>
        /// Set once in the constructor to the shared Rg.Plugins.Popup navigation instance.
        /// </summary>
        protected IPopupNavigation _popupNavigation;
        /// <summary>
        /// Null until the page first appears. Each appearance replaces it, so a result must be set
        /// on the instance created for the current showing.
        /// </summary>
        public TaskCompletionSource<object> Reply { get; set; }
        protected DialogBasePopUpPage()
        {
            InitializeComponent();

            _popupNavigation = PopupNavigation.Instance;
            // A tap on the background cannot end the dialog without a reply.
            CloseWhenBackgroundIsClicked = false;
        }

        protected override void OnAppearing()
        {
            base.OnAppearing();

            // The label gets Message as it is at this moment. This code does not copy later
            // changes to Message into the label.
            messageLabel.Text = Message;

            OnApearing?.Invoke();

            // A new source for each appearance keeps a result set during an earlier showing from
            // completing the current one.
            Reply = new TaskCompletionSource<object>();

            // Runs on the main thread after OnAppearing returns. The first 100 ms delay comes
            // before FocusTrap takes focus with the software keyboard turned off. The second delay
            // keeps that focus for 100 ms before releasing it.
            Dispatcher.BeginInvokeOnMainThread(
                async () =>
                {
                    await Task.Delay(100);
                    FocusTrap.UseSoftwareKeyboard = false;
                    FocusTrap.Focus();
                    await Task.Delay(100);
                    FocusTrap.Unfocus();
                });
        }

        /// <summary>
        /// Returns the task of the current Reply. Calling this before the page has appeared reads a
        /// null Reply. A task taken before a later reappearance belongs to a source that the next
        /// OnAppearing replaces.
        /// </summary>
        public virtual Task<object> GetResult() => Reply.Task;
    }
}
