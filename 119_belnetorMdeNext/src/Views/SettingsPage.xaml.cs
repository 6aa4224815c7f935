/*
 * Sets up the settings page by giving the XAML-bound view model this page's navigation and a
 * post-sync callback that opens a new login page, then loads lock settings before construction
 * ends. It also passes switch changes on to the view model or to the input fields.
 */
using System.Threading.Tasks;
using belnetor.Mde.Next.ViewModels;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace belnetor.Mde.Next.Views
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class SettingsPage : ContentPage
    {
        private bool toggle = false;
        /// <summary>
        /// Set only by the parameterized constructor and cleared on the first OnAppearing, so
        /// RefreshView runs once per such construction.
        /// </summary>
        private bool first = false;

        public SettingsPage(MainFlyoutPage parent)
        {
            InitializeComponent();
            var vm = (SettingsPageViewModel)BindingContext;
            vm.Navigation = Navigation;
            vm.SyncCompletedAction = async () =>
            {
                await parent.LookUpDetailPage(new LoginPage(parent));
            };
            var t = Task.Run(async () =>
            {
                await vm.InitLockSettings();
            });
            // Blocks until InitLockSettings finishes, so lock settings are loaded before the page
            // can appear.
            t.Wait();
            first = true;
        }

        public SettingsPage()
        {
        }

        protected override void OnAppearing()
        {
            base.OnAppearing();
            var vm = (SettingsPageViewModel)BindingContext;
            if (first)
                vm.RefreshView();
            first = false;
        }

        private void SwitchOnline_Toggled(object sender, ToggledEventArgs e)
        {
            var vm = (SettingsPageViewModel)BindingContext;
            // ignore first toggle -> only ocure because of SetBindings -> BindingContext
            if (toggle)
                vm.ToggleOnlineCommand?.Execute(null);
            toggle = true;
        }

        private void SwitchSoftKeyboard_Toggled(object sender, ToggledEventArgs e)
        {
            // Copies the switch state to all three fields, keeping their keyboard mode identical.
            Ip.UseSoftKeyboard = KeyboardSwitch.IsToggled;
            Port.UseSoftKeyboard = KeyboardSwitch.IsToggled;
            dataConnection.UseSoftKeyboard = KeyboardSwitch.IsToggled;
        }
    }
}
