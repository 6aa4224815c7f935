/*
 * Page bound to a LoginPageViewModel that moves keyboard focus to the first empty password field,
 * or to the submit button once all three hold text, whenever it appears or the view model calls
 * its SetFocus callback.
 */
using System.CodeDom.Compiler;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

using belnetor.Mde.Next.ViewModels;
using belnetor.Mde.Next.Controls;


namespace belnetor.Mde.Next.Views
{
    [XamlCompilation(XamlCompilationOptions.Compile)]

    public partial class ChangePasswordPage : ContentPage
    {
        public ChangePasswordPage(LoginPageViewModel vm)
        {
            InitializeComponent();

            BindingContext = vm;

            // The callback's argument is ignored.
            vm.SetFocus = (s) => SetFocus(); // cant set from xaml afaict
        }

        protected override void OnAppearing()
        {
            base.OnAppearing();

            SetFocus();
        }

        void SetFocus()
        {
            if (!(BindingContext is LoginPageViewModel vm)) return;

            IconedEntry entry = null;
            
            // Fields are checked in form order, so an empty Password wins over any empty later
            // field.
            if (string.IsNullOrEmpty(vm.Password)) entry = Password;
            if (entry == null && string.IsNullOrEmpty(vm.NewPassword)) entry = NewPassword;
            if (entry == null && string.IsNullOrEmpty(vm.ConfirmNewPassword)) entry = ConfirmNewPassword;

            if (entry != null)
                entry.Focus();
            else
                SubmitButton.Focus();
        }
    }
}
