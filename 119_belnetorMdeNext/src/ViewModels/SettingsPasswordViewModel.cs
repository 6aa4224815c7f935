/*
 * Drives the settings password page, which either unlocks the settings with the existing password
 * or defines or changes one. The page opens in change mode when no password is defined yet.
 * SubmitNewPasswordCommand is the single submit path: outside change mode it runs LoginCommand. In
 * change mode it checks that the two new entries match, unlocks with the current Password, changes
 * the password and then logs in with the new one. LoginCommand closes the page once.
 */
using System;
using System.Windows.Input;
using belnetor.Mde.Next.Resources;
using belnetor.Mde.Next.Services;
using MvvmHelpers.Commands;
using MvvmHelpers.Interfaces;
using Xamarin.Forms;

namespace belnetor.Mde.Next.ViewModels
{
    public class SettingsPasswordViewModel : MdeBaseViewModel
    {
        public IAsyncCommand LoginCommand { get; set; }
        public ICommand ChangePasswordCommand { get; set; }
        public IAsyncCommand SubmitNewPasswordCommand { get; set; }
        public ICommand FocusCommand { get; set; }

        private string _password;
        public string Password
        {
            get { return _password; }
            set { _password = value; OnPropertyChanged("Password"); }
        }

        private string _newPassword;
        public string NewPassword
        {
            get { return _newPassword; }
            set { _newPassword = value; OnPropertyChanged("NewPassword"); }
        }

        private string _confirmNewPassword;
        public string ConfirmNewPassword
        {
            get { return _confirmNewPassword; }
            set { _confirmNewPassword = value; OnPropertyChanged("ConfirmNewPassword"); }
        }

        private string _selectedConnectionName;
        public string SelectedConnectionName
        {
            get { return _selectedConnectionName; }
            set { _selectedConnectionName = value; OnPropertyChanged("SelectedConnectionName"); }
        }

        /// <summary>
        /// True only when both a database and a host are defined in SettingsService.
        /// </summary>
        public bool SettingsDefined
        {
            get { return SettingsService.IsDatabaseDefined() && SettingsService.IsHostDefined(); }
        }

        private bool _changePasswordVisible = false;
        /// <summary>
        /// Set on the first successful login so that PopAsync and the task completion run once.
        /// </summary>
        private bool _loggedIn = false;
        /// <summary>
        /// The setter raises only its own name; ChangePasswordCommand writes the field and raises
        /// the dependent captions itself.
        /// </summary>
        public bool ChangePasswordVisible
        {
            get { return _changePasswordVisible; }
            set { _changePasswordVisible = value; OnPropertyChanged("ChangePasswordVisible"); }
        }
        /// <summary>
        /// Derived and not notified by the setter above, so it must be raised wherever change mode
        /// switches.
        /// </summary>
        public bool ChangePasswordInvisible
        {
            get { return !ChangePasswordVisible; }
        }

        public bool PasswordVisible
        {
            get { return SettingsService.SettingsPasswordDefined; }
        }

        /// <summary>
        /// Shows the unlock prompt only when a password exists and change mode is off, and the
        /// define-password text otherwise. The setter ignores its value and just re-raises the
        /// property.
        /// </summary>
        public string InfoLabel
        {
            get
            {
                return SettingsService.SettingsPasswordDefined && !ChangePasswordVisible 
                    ? AppResources.SettingsUnlock
                    : AppResources.SettingsDefinePassword;
            }
            set
            {
                OnPropertyChanged("InfoLabel");
            }
        }

        /// <summary>
        /// Reads the field directly: "change password" text in change mode, the OK caption
        /// otherwise.
        /// </summary>
        public string SubmitCaption
        {
            get { return _changePasswordVisible ? AppResources.ChangePassword : AppResources.DialogOK; }
        }

        public SettingsPasswordViewModel()
        {
            LoginCommand = new AsyncCommand(async() => 
            {
                try
                {
                    // If UnlockSettings throws, the error is shown and the page stays open for
                    // another try.
                    await SettingsService.UnlockSettings(Password);
                    if (_loggedIn) return;
                    _loggedIn = true;
                    await Navigation.PopAsync();
                    // Completing the task resumes the caller awaiting ClosedTask; a second tap
                    // returns above.
                    _taskCompletionSource.SetResult(true);
                }
                catch(Exception ex)
                {
                    ShowError(ex.Message);
                }
            });

            // Switches to change mode by writing the field and raising all four properties that
            // depend on it; going through the setter would raise only one.
            ChangePasswordCommand = new Command(() =>
            {
                _changePasswordVisible = true;
                OnPropertyChanged("ChangePasswordVisible");
                OnPropertyChanged("ChangePasswordInvisible");
                OnPropertyChanged("SubmitCaption");
                OnPropertyChanged("InfoLabel");
            });

            SubmitNewPasswordCommand = new AsyncCommand(async () =>
            {
                try
                {
                    if (!ChangePasswordVisible)
                    {
                        await LoginCommand.ExecuteAsync();
                        return;
                    }

                    // Null and empty entries are both set to "", so a null NewPassword and an
                    // empty ConfirmNewPassword count as a match, and an empty new password can be
                    // submitted.
                    if(string.IsNullOrEmpty(NewPassword)) NewPassword = "";
                    if(string.IsNullOrEmpty(ConfirmNewPassword)) ConfirmNewPassword = "";
                    if (NewPassword != ConfirmNewPassword)
                    {
                        ShowInfo(AppResources.PasswordDoesNotMatch);
                        return;
                    }

                    // The current password must unlock first. Copying the new password into
                    // Password then lets LoginCommand's UnlockSettings use it.
                    await SettingsService.UnlockSettings(Password);
                    await SettingsService.ChangePassword(NewPassword);
                    Password = NewPassword;
                    await LoginCommand.ExecuteAsync();
                }
                catch(Exception ex)
                {
                    ShowError(ex.Message);
                }
            });

            FocusCommand = new Command(() =>
            {
                SetFocus?.Invoke(null);
            });

            // With no password defined, the page starts in change mode, so InfoLabel asks for a
            // new password and SubmitCaption shows the change caption.
            ChangePasswordVisible = !SettingsService.SettingsPasswordDefined;
        }
    }
}
