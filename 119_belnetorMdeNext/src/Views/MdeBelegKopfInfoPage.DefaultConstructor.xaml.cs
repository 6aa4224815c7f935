/*
 * Parameterless page constructor; its only work is building the layout declared in XAML.
 */
using belnetor.Mde.Next.ViewModels;
using Rg.Plugins.Popup.Pages;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace belnetor.Mde.Next.Views
{
    public partial class MdeBelegKopfInfoPage : ContentPage
    {
        public MdeBelegKopfInfoPage()
        {
            // Named XAML elements stay null until this call assigns them.
            InitializeComponent();
        }
    }
}
