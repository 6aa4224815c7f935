/*
 * Code-behind for an Rg.Plugins.Popup page; its constructor only loads the layout declared in
 * XAML.
 */
using Rg.Plugins.Popup.Pages;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace belnetor.Mde.Next.Views
{
    public partial class BusyPopupPage : PopupPage
    {
        public BusyPopupPage()
        {
            this.InitializeComponent();
        }
    }
}
