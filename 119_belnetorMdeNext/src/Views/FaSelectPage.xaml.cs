/*
 * Binds the page to a FaViewModel and gives the view model a delegate that focuses the FaBelId
 * field, which also runs each time the page appears. The hardware back button is intercepted so
 * cancellation runs asynchronously first.
 */
using Xamarin.CommunityToolkit.Extensions;
using Xamarin.Essentials;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;
using belnetor.Mde.Next.Resources;
using belnetor.Mde.Next.ViewModels;
using System;
using System.Linq;
using Plugin.NFC;

namespace belnetor.Mde.Next.Views
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class FaSelectPage : ContentPage
    {
        public FaSelectPage(ViewModels.FaViewModel faModel)
        {
            InitializeComponent();
            BindingContext = faModel;
            //Set UI destinations (UI references from view model)
            faModel.SetFaFocus = SetFaFocus;
        }

        protected override bool OnBackButtonPressed()
        {
            var vm = (ViewModels.FaViewModel)BindingContext;
            Device.BeginInvokeOnMainThread(async () => {
                
                // The page is popped only if CancelBeleg returns true, but the bar color is reset
                // either way.
                var result = await vm.MdeBuilder.CancelBeleg(false);

                vm.ChangeBarBackgroundColor(null);

                if(result)
                    await Navigation.PopAsync();
            });
            
            // Returning true suppresses default back navigation at once; any pop happens later in
            // the queued lambda.
            return true;
        }

        protected override void OnAppearing()
        {
            base.OnAppearing();
            SetFaFocus();
        }

        private void SetFaFocus()
        {
            // Posting to the main thread lets the view model call this delegate from any thread.
            Device.BeginInvokeOnMainThread(()=> {
                FaBelId.Focus();
            });
        }
    }
}
