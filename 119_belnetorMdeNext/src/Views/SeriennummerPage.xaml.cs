/*
 * Runs the serial number screen around a SeriennummernViewModel: the constructor binds the view
 * model and gives it a focus callback, the back button asks the view model's Cancel before
 * leaving, and each appearance picks scan or search mode.
 */
using System;
using System.Linq;
using System.Threading.Tasks;
using belnetor.Mde.Next.ViewModels;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace belnetor.Mde.Next.Views
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class SeriennummerPage : ContentPage
    {
        public SeriennummerPage(SeriennummernViewModel vm)
        {
            InitializeComponent();
            BindingContext = vm;
            // The callback ignores its argument, waits 100 ms, then focuses the filter entry on
            // the main thread.
            vm.SetFocus = async s =>
            {
                await Task.Delay(100);
                this.Dispatcher.BeginInvokeOnMainThread(() => {
                    SeriennummerFilter.Focus();
                });
            };
        }


        protected override bool OnBackButtonPressed()
        {
            SeriennummernViewModel vm = (SeriennummernViewModel)BindingContext;
            Device.BeginInvokeOnMainThread(async () =>
            {
                var result = await vm.Cancel();
                if (result == true) 
                   await Navigation.PopAsync();
            });

            // Returning true always blocks the default back navigation; the page is popped only
            // when Cancel yields true.
            return true;
        }

        protected override async void OnAppearing()
        {
            base.OnAppearing();

            this.SeriennummerFilter.Focus();

            SeriennummernViewModel vm = (SeriennummernViewModel)this.BindingContext;

           // Scan mode is chosen if the list header is hidden, any group holds a captured serial
           // number, or the settings report offline; otherwise search mode.
           bool Scannen = !vm.ListHeaderVisible
               || vm.ErfasstSeriennummernGroup.SelectMany(a => a).Any()
               || !vm.SettingsService.Online;

            await vm.SetModeCommand.ExecuteAsync(Scannen ? SeriennummernMode.Scannen : SeriennummernMode.Suchen);
        }
    }
}
