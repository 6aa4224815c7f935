/*
 * Extends the partial page class with a check for whether the app runs on Android or iOS.
 */
using belnetor.Mde.Next.ViewModels;
using Rg.Plugins.Popup.Events;
using Rg.Plugins.Popup.Services;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace belnetor.Mde.Next.Views {
    public partial class BelegPositionenPage : ContentPage {
        /// <summary>
        /// Any runtime platform other than these two gives false.
        /// </summary>
        private bool IsXamarin => Device.RuntimePlatform == Device.Android || Device.RuntimePlatform == Device.iOS;
    }
}
