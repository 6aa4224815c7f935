/*
 * Binds a ChargeBestandItemViewModel to the page, lets its Cancel() decide whether the back button
 * may leave, and on appearing focuses Menge with its text selected.
 */
using belnetor.Mde.Next.ViewModels;
using System.Threading.Tasks;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace belnetor.Mde.Next.Views
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class ChargePage : ContentPage
    {
        public ChargePage(ChargeBestandItemViewModel vm)
        {
            InitializeComponent();
            BindingContext = vm;
        }

        protected override bool OnBackButtonPressed()
        {
            var vm = (ChargeBestandItemViewModel)BindingContext;

            bool result = true;

            // The back press is always consumed here; the page pops itself only after the awaited
            // vm.Cancel() returns true, since an async answer cannot be returned synchronously.
            Device.BeginInvokeOnMainThread(async () =>
            {
                result = await vm.Cancel();

                if (result)
                    await Navigation.PopAsync();
            });

            return true;
        }

        protected override void OnAppearing()
        {
            base.OnAppearing();

            Dispatcher.BeginInvokeOnMainThread(async () =>
            {
                Menge.Focus();

                // The short wait separates the focus request from setting cursor and selection.
                await Task.Delay(100);

                Menge.entryElement.CursorPosition = 0;
                // Cursor at 0 with full-length selection highlights all existing text; empty or
                // whitespace text gets no selection.
                if (!string.IsNullOrWhiteSpace(Menge.entryElement.Text))
                    Menge.entryElement.SelectionLength = Menge.entryElement.Text.Length;
            });
        }
    }
}
