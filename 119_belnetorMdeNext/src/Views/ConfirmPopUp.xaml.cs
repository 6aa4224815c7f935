/*
 * Shows a confirmation popup whose message, button colours, icons and captions are bindable
 * properties, with defaults taken from the app's localized strings and resources. The two tap
 * handlers close the popup and hand true or false back as its result. A shared flag makes sure
 * only the first tap on either button dismisses it.
 */
using belnetor.Mde.Next.Resources;
using System;
using Xamarin.CommunityToolkit.UI.Views;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace belnetor.Mde.Next.Views
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class ConfirmPopUp : Popup
    {
        #region BindableProperty
        /// <summary>
        /// The default message is read from AppResources once, when the static fields initialize,
        /// so a later language change does not alter this default.
        /// </summary>
        public static readonly BindableProperty MessageProperty = BindableProperty.Create(
            nameof(Message), typeof(string), typeof(ConfirmPopUp), AppResources.AreYouSure);
        public string Message
        {
            get { return (string)GetValue(MessageProperty); }
            set { SetValue(MessageProperty, value); }
        }

        /// <summary>
        /// The default is looked up in Application.Current.Resources when ConfirmPopUp's static
        /// fields first initialize. Application.Current and its "Error" entry must therefore exist
        /// before the type is first used, and later edits to that resource do not change this
        /// default.
        /// </summary>
        public static readonly BindableProperty YesColorProperty = BindableProperty.Create(
            nameof(YesColor), typeof(Color), typeof(ConfirmPopUp), Application.Current.Resources["Error"]);
        public Color YesColor
        {
            get { return (Color)GetValue(YesColorProperty); }
            set { SetValue(YesColorProperty, value); }
        }

        public static readonly BindableProperty YesTextColorProperty = BindableProperty.Create(
            nameof(YesTextColor), typeof(Color), typeof(ConfirmPopUp), Color.White);
        public Color YesTextColor
        {
            get { return (Color)GetValue(YesTextColorProperty); }
            set { SetValue(YesTextColorProperty, value); }
        }

        public static readonly BindableProperty NoColorProperty = BindableProperty.Create(
            nameof(NoColor), typeof(Color), typeof(ConfirmPopUp), Color.White);
        public Color NoColor
        {
            get { return (Color)GetValue(NoColorProperty); }
            set { SetValue(NoColorProperty, value); }
        }

        /// <summary>
        /// Like YesColor, this default is fixed from the "BlueDarkest" application resource at type
        /// initialization.
        /// </summary>
        public static readonly BindableProperty NoTextColorProperty = BindableProperty.Create(
            nameof(NoTextColor), typeof(Color), typeof(ConfirmPopUp), Application.Current.Resources["BlueDarkest"]);
        public Color NoTextColor
        {
            get { return (Color)GetValue(NoTextColorProperty); }
            set { SetValue(NoTextColorProperty, value); }
        }

        public static readonly BindableProperty YesIconProperty = BindableProperty.Create(
            nameof(YesIcon), typeof(string), typeof(ConfirmPopUp), "\ue872");
        public string YesIcon
        {
            get { return (string)GetValue(YesIconProperty); }
            set { SetValue(YesIconProperty, value); }
        }

        public static readonly BindableProperty NoIconProperty = BindableProperty.Create(
            nameof(NoIcon), typeof(string), typeof(ConfirmPopUp), "\ue5c9");
        public string NoIcon
        {
            get { return (string)GetValue(NoIconProperty); }
            set { SetValue(NoIconProperty, value); }
        }

        /// <summary>
        /// The captions default to Delete and Cancel, so a caller confirming some other kind of
        /// action must set both.
        /// </summary>
        public static readonly BindableProperty YesCaptionProperty = BindableProperty.Create(
            nameof(YesCaption), typeof(string), typeof(ConfirmPopUp), AppResources.Delete);
        public string YesCaption
        {
            get { return (string)GetValue(YesCaptionProperty); }
            set { SetValue(YesCaptionProperty, value); }
        }

        public static readonly BindableProperty NoCaptionProperty = BindableProperty.Create(
            nameof(NoCaption), typeof(string), typeof(ConfirmPopUp), AppResources.Cancel);
        public string NoCaption
        {
            get { return (string)GetValue(NoCaptionProperty); }
            set { SetValue(NoCaptionProperty, value); }
        }
        #endregion

        /// <summary>
        /// Shared by both tap handlers and never reset, so each popup instance can be dismissed
        /// only once.
        /// </summary>
        private bool _inAction = false;

        public ConfirmPopUp()
        {
            InitializeComponent();
        }

        /// <summary>
        /// Any tap after the first, on either button, returns early instead of calling Dismiss
        /// again. The first tap returns true as the popup's result.
        /// </summary>
        private void Yes_Tapped(object sender, EventArgs e)
        {
            if (_inAction) return;
            _inAction = true;
            Dismiss(true);
        }

        /// <summary>
        /// Mirrors Yes_Tapped but returns false, so a caller awaiting the result treats it as a
        /// refusal.
        /// </summary>
        private void No_Tapped(object sender, EventArgs e)
        {
            if (_inAction) return;
            _inAction = true;
            Dismiss(false);
        }
    }
}
