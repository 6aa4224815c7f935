/*
 * A popup dialog whose constructor builds its XAML-defined layout and then sets Message to the
 * caller's text.
 */
using Rg.Plugins.Popup.Pages;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace belnetor.Mde.Next.Views
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class DialogConfirmPopUp : DialogBasePopUp
    {
        public DialogConfirmPopUp(string message)
        {
            InitializeComponent();
            Message = message;
        }
    }
}
