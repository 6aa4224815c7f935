/*
 * Page that exposes a logout command and tells the parent flyout's menu page whether it is
 * visible: appearing runs the optional static toolbar hook and sets InBelegBereich true, and
 * disappearing sets it false. Logout clears the settings service's user, then navigates the parent
 * to a new LoginPage.
 */
using System;
using System.Windows.Input;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace belnetor.Mde.Next.Views
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class BelegBereichPage : ContentPage
    {
        /// <summary>
        /// Null means no hook runs; it is invoked on every appearance.
        /// </summary>
        public static Action AndroidActionRegisterToolbar { get; set; }

        private MainFlyoutPage _parent;
        private ICommand _logoutCommand;

        public ICommand LogoutCommand
        {
            get { return _logoutCommand; }
            set { _logoutCommand = value; OnPropertyChanged(nameof(LogoutCommand)); }
        }

        public BelegBereichPage(MainFlyoutPage parent)
        {
            InitializeComponent();

            _parent = parent;
            LogoutCommand = new MvvmHelpers.Commands.AsyncCommand(async () => 
            {
                var sett = Startup.ServiceProvider.GetService<Data.Services.ISettingsService>();
                // The user is cleared before the login page is shown.
                sett.MdeUser = null;

                await parent.LookUpDetailPage(new LoginPage(parent));
            });
        }

        protected override void OnAppearing()
        {
            base.OnAppearing();
            AndroidActionRegisterToolbar?.Invoke();
            _parent.MenuPage.InBelegBereich = true;
        }
        protected override void OnDisappearing()
        {
            base.OnDisappearing();
            _parent.MenuPage.InBelegBereich = false;
        }
    }
}
