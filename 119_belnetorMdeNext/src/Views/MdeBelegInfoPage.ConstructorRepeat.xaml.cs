/*
 * Builds the page from a shared view model, binds it, and fills its data from the store's result
 * before loading the XAML.
 */
using belnetor.Mde.Next.ViewModels;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace belnetor.Mde.Next.Views
{
    public partial class MdeBelegInfoPage : ContentPage
    {
        public MdeBelegInfoPage()
        {
            var vm = GlobalVars.Instance.GetViewModel<MdeBelegInfoViewModel>();
            BindingContext = vm;
            // This runs before InitializeComponent, so the bindings the XAML creates first read
            // Data already filled from the store's result.
            vm.Data = vm.MdeAuftragStore.Result;
            InitializeComponent();
        }
    }
}
