using belnetor.Mde.Next.Controls;
using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.Resources;
using belnetor.Mde.Next.Services;
using belnetor.Mde.Next.ViewModels;
using System.Linq;
using Xamarin.CommunityToolkit.Helpers;
using Xamarin.Forms;
using Xamarin.Forms.Internals;
using Xamarin.Forms.Xaml;

namespace belnetor.Mde.Next.Views
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class ErfassungLadungstraegerPage : AndroidBackButtonContentPage
    {
        /// <summary>
        /// Page for picking load carriers. The view model supplied here replaces the one the XAML
        /// creates, so the caller owns the view model whose task result it awaits.
        /// </summary>
        public ErfassungLadungstraegerPage(LadungstraegerListViewModel vm)
        {
           
            InitializeComponent();
            // The view model moves focus back to the barcode field through this delegate, without
            // holding a reference to the page.
            vm.SetFocus = (s) => BarcodeInput.Focus();
            BindingContext = vm;
            CustomBackButtonAction = () => OnBackButtonPressed();
        }

        protected override bool OnBackButtonPressed()
        {
            try
            {
                // IsBusy blocks a second back press; it stays set once the page is popping, so a
                // second press neither pops the caller's page nor sets the result again.
                if (IsBusy) return true;
                IsBusy = true;
                var vm = BindingContext as LadungstraegerListViewModel;
                // Back hands the caller an empty sequence, not null. A result that was already
                // set is left as it is.
                vm._taskCompletionSource.TrySetResult(Enumerable.Empty<MdeBelegLadungstraeger>());
                Navigation.PopAsync();
                return true;
            }
            catch
            {
                IsBusy = false;
                throw;
            }
        }

        protected override void OnAppearing()
        {
            base.OnAppearing();
            BarcodeInput.Focus();
        }
    }
}
