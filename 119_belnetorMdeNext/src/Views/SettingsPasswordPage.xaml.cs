/*
 * Page for the settings-password form that moves keyboard focus to the first empty, visible
 * password field, or else to the submit button. Focus is set on appearing and whenever the view
 * model calls the SetFocus callback wired in the constructor.
 */
using belnetor.Mde.Next.ViewModels;
using Xamarin.CommunityToolkit.Extensions;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace belnetor.Mde.Next.Views
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class SettingsPasswordPage
    {
        public SettingsPasswordPage(SettingsPasswordViewModel vm)
        {
            InitializeComponent();
            BindingContext = vm;
            // The lambda ignores its argument, so the view model uses this only to request
            // refocus.
            vm.SetFocus = s => SetFocus();
        }

        protected override void OnAppearing()
        {
            base.OnAppearing();
            SetFocus();
        }

        private void SetFocus()
        {
            // If the binding context is not this view model, no focus change happens.
            if (!(BindingContext is SettingsPasswordViewModel vm))
                return;

            var element = null as View;

            if (string.IsNullOrEmpty(vm.Password) && vm.PasswordVisible)
                element = Password;
            // Like the Password check, these test ChangePasswordVisible, so an empty
            // change-password field is skipped while it is hidden.
            element ??= string.IsNullOrEmpty(vm.NewPassword) && vm.ChangePasswordVisible ? NewPassword : null;
            element ??= string.IsNullOrEmpty(vm.ConfirmNewPassword) && vm.ChangePasswordVisible ? ConfirmNewPassword : null;
            // The submit button is the fallback, so element is never null at Focus.
            element ??= SubmitButton;

            element.Focus();
        }
    }
}
