/*
 * Binds the given view model to this Xamarin.Forms page and moves keyboard focus to the
 * FilterString entry, both when the page appears and whenever the view model invokes its
 * FocusRequest callback.
 */
using System;
using System.Threading.Tasks;

using Xamarin.Forms;
using Xamarin.Forms.Xaml;

using belnetor.Mde.Next.ViewModels;

namespace belnetor.Mde.Next.Views
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class PpsZeiterfassungBatchSelectFaPage : ContentPage
    {
        public PpsZeiterfassungBatchSelectFaPage(PpsZeitBatchSelectFaViewModel vm)
        {
            InitializeComponent();

            this.BindingContext = vm;

            // As an async lambda wrapped in Action, the callback returns to the view model before
            // focus happens, waits 200 ms, and then queues Focus on the main thread, whichever
            // thread the continuation resumes on.
            vm.FocusRequest = new Action(async () =>
            {
                await Task.Delay(200);

                Dispatcher.BeginInvokeOnMainThread(() =>
                {
                    FilterString.Focus();
                });
            });
        }

        protected override void OnAppearing()
        {
            base.OnAppearing();
            FilterString.Focus();
        }
    }
}
