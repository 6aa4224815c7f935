/*
 * Page that binds the given view model and keeps focus on the barcode input, both when shown and
 * whenever the view model asks.
 */
using belnetor.Mde.Next.ViewModels;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace belnetor.Mde.Next.Views
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class ErfassungColliPage : ContentPage
    {
        public ErfassungColliPage(ErfassungColliListViewModel vm)
        {
            InitializeComponent();
            // The argument is ignored; every request just focuses the barcode field.
            vm.SetFocus = s => BarcodeInput.Focus();
            BindingContext = vm;
        }

        protected override void OnAppearing()
        {
            // Runs on each appearance, not only the first.
            BarcodeInput.Focus();
        }
    }
}
