/*
 * Builds the settings page and hands its view model the caller's navigation, save flag and
 * culture-change callback.
 */
namespace belnetor.Mde.Next.Views {
    [Xamarin.Forms.Xaml.XamlCompilation(Xamarin.Forms.Xaml.XamlCompilationOptions.Compile)]
    public partial class UserSettingsPage : Xamarin.Forms.ContentPage {
        public UserSettingsPage(Xamarin.Forms.INavigation nav, bool saveSettings, global::System.Action cultureChangedCallback) {
            this.InitializeComponent();
            // BindingContext must already hold a UserSettingsPageViewModel after
            // InitializeComponent; another type makes this cast throw, and null fails on the next
            // line.
            var vm = ((belnetor.Mde.Next.ViewModels.UserSettingsPageViewModel)this.BindingContext);
            vm.Navigation = nav;
            vm.SaveSettings = saveSettings;
            vm._cultureChangedCallback = cultureChangedCallback;
        }
    }
}
