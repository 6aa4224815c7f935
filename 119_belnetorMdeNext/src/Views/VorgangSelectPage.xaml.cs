/*
 * Page bound to a VorgangViewModel that gives the model a focus callback and takes over the back
 * button, leaving only after the model's builder reports a successful cancel.
 */
using belnetor.Mde.Next.ViewModels;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace belnetor.Mde.Next.Views
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class VorgangSelectPage : ContentPage
    {
        public VorgangSelectPage(VorgangViewModel model)
        {
            InitializeComponent();
            BindingContext = model;
            // The field argument is ignored, so every call focuses txtVorgangId.
            model.SetFocus = SetFocus;
        }

        protected override bool OnBackButtonPressed()
        {
            VorgangViewModel vm = (VorgangViewModel)BindingContext;

            Device.BeginInvokeOnMainThread(async () =>
            {
                bool result = await vm.MdeBuilder.CancelBeleg(false);
                vm.ChangeBarBackgroundColor(null);
                // A false result keeps the user on this page.
                if (result)
                    await Navigation.PopAsync();
            });
            // Returning true stops the default back navigation, and popping happens later inside
            // the queued block.
            return true;
        }

        protected override void OnAppearing()
        {
            base.OnAppearing();
            SetFocus(null);
        }
        private void SetFocus(string field)
        {
            Device.BeginInvokeOnMainThread(() =>
            {
                txtVorgangId.Focus();
            });
        }
    }
}
