/*
 * Login screen that binds a LoginPageViewModel and, on each appearance, sends the user to settings
 * when none are defined, or else loads the last login data once and focuses the user name or
 * password field after a short delay.
 */
using belnetor.Mde.Next.Controls;
using belnetor.Mde.Next.ViewModels;

using System;

using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace belnetor.Mde.Next.Views
{
	[XamlCompilation(XamlCompilationOptions.Compile)]
	public partial class LoginPage : ContentPage
	{
		private readonly MainFlyoutPage _parent;

		/// <summary>
		/// Set when the view model moves focus to the password field, so the next OnAppearing skips
		/// its own focus step.
		/// </summary>
		private bool setFocusCalled = false;
		private bool firstAppearing = true;

		/// <summary>
		/// Initializes a new instance of the <see cref="LoginPage"/> class.
		/// </summary>
		/// <param name="parent">The parent.</param>
		public LoginPage(MainFlyoutPage parent)
		{
			this.InitializeComponent();

			var vm = new LoginPageViewModel(parent)
			{
				Navigation = Navigation,
				SetFocus = (s) =>
				{
					// Only the "pass" key is handled; other values are ignored.
					if (s == "pass")
					{
						Password.Focus();
						setFocusCalled = true;
					}
				}
			};
			BindingContext = vm;

			_parent = parent;

			_parent.MenuPage.LoginCaption = "";

			vm.SwitchNFC(true);
		}

		protected override async void OnAppearing()
		{
			base.OnAppearing();
			var vm = BindingContext as LoginPageViewModel;

			if (!vm.SettingsDefined)
			{
				await DisplayAlert("Fehler", "Keine verbindung zu Server.", "OK");
				await _parent.LookUpDetailPage(new SettingsPage(_parent));
				return;
			}

			if (setFocusCalled)
			{
				// The flag is reset here, so only one appearance is skipped.
				setFocusCalled = false;
				return;
			}

			// The field is chosen before the last login data is loaded, so on first appearance it
			// reflects the user name from before that load.
			var ctlr = string.IsNullOrEmpty(vm.UserName) ? UserName : Password;
			if(firstAppearing)
				await vm.InitializeLastLoginDataAsync();
			firstAppearing = false;

			// Workaround (!!!) für Xamarin.Forms v5.0.0.2337:
			// current NavigationPage does not propperly generate OnAppearing events
			await System.Threading.Tasks.Task.Delay(200);

			this.Dispatcher.BeginInvokeOnMainThread(() =>
			{
				ctlr.Focus();
			});
		}
	}
}
