/*
 * Code-behind for a Xamarin Community Toolkit popup, with XAML compiled at build time; the
 * constructor only loads the declared layout.
 */
using Xamarin.CommunityToolkit.UI.Views;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace belnetor.Mde.Next.Views
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class BusyPopUp : Xamarin.CommunityToolkit.UI.Views.Popup
    {
        public BusyPopUp()
        {
            this.InitializeComponent();
        }
    }
}
