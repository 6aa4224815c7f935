/*
 * Page that binds to the view model given to its constructor and handles the hardware back button
 * itself, popping the page from the navigation stack asynchronously.
 */
using belnetor.Mde.Next.ViewModels;
using Xamarin.Essentials;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace belnetor.Mde.Next.Views
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class FavoritPage : ContentPage
    {
        public FavoritPage(FavoritViewModel vm)
        {
            InitializeComponent();
            BindingContext = vm;
        }

        protected override bool OnBackButtonPressed()
        {
            var vm = (FavoritViewModel) BindingContext;
            var close = true;
            Device.BeginInvokeOnMainThread(async () => { if (close) await Navigation.PopAsync(); });
            // Returning true marks the press as handled, so the default back navigation does not
            // run and only the queued pop removes the page.
            return true;
        }

        protected override void OnAppearing()
        {
            base.OnAppearing();
        }
    }
}
