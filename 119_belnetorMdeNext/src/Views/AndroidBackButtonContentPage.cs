/*
 * A content page that carries back-button settings: an action, and a bindable flag, false by
 * default, that says whether to override the button. The page itself runs neither of them.
 */
using System;
using Xamarin.Forms;

namespace belnetor.Mde.Next.Views
{
    //See: https://stackoverflow.com/questions/38591279/android-back-button-event-in-xamarin-forms
    #region Platform specific content page

    public class AndroidBackButtonContentPage : ContentPage
    {

        public Action CustomBackButtonAction { get; set; }

        public bool EnableBackButtonOverride
        {
            get => (bool)GetValue(EnableBackButtonOverrideProperty);
            set => SetValue(EnableBackButtonOverrideProperty, value);
        }

        /// <summary>
        /// A one-way bindable property, so a binding source can set the flag but changes made on
        /// the page do not flow back.
        /// </summary>
        public static readonly BindableProperty EnableBackButtonOverrideProperty =
        BindableProperty.Create("EnableBackButtonOverride", typeof(bool),
            typeof(AndroidBackButtonContentPage), false, BindingMode.OneWay);
    }

    #endregion
}
