/*
 * Backs the settings page, and nearly every property reads and writes straight through
 * SettingsService, so the page holds no copy of its own apart from the selected connection and the
 * fetched connection list. The constructor wires five async commands. One fetches connections from
 * Host and lets the user pick one, one syncs the chosen database through DbSyncService, one
 * deletes its local SQLite file after confirmation, one probes the server when Online is on, and
 * one locks the settings or opens the password page. No setter raises "Locked" or "LockedIcon", so
 * the unlock command, RefreshView and InitLockSettings raise them by hand.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net.Http;
using System.Threading.Tasks;
using belnetor.Extensions.Data;
using belnetor.Extensions.Http;
using belnetor.Mde.Next.Resources;
using belnetor.Mde.Next.Services;
using belnetor.Mde.Next.Tools;
using belnetor.Mde.Next.Views;
using Microsoft.Data.Sqlite;
using Microsoft.Extensions.DependencyInjection;
using MvvmHelpers.Commands;
using MvvmHelpers.Interfaces;
using Plugin.Connectivity;
using Rg.Plugins.Popup.Pages;
using Rg.Plugins.Popup.Services;
using Xamarin.Forms;

namespace belnetor.Mde.Next.ViewModels
{
    public class SettingsPageViewModel : MdeBaseViewModel
    {
        public IAsyncCommand SyncDatabaseCommand { get; }
        public IAsyncCommand DropDatabaseCommand { get; }
        public IAsyncCommand GetConnectionsCommand { get; }
        public IAsyncCommand ToggleOnlineCommand { get; }
        public IAsyncCommand UnlockSettingsCommand { get; }

        /// <summary>
        /// Besides storing the value, each edit re-evaluates the enabled state of
        /// GetConnectionsCommand, whose predicate tests Host; Port does the same.
        /// </summary>
        public string IpAdress
        {
            get { return SettingsService.IpAdress; }
            set
            {
                SettingsService.IpAdress = value;
                OnPropertyChanged("IpAdress");
                (GetConnectionsCommand as AsyncCommand)?.RaiseCanExecuteChanged();
            }
        }

        public int Port
        {
            get { return SettingsService.Port; }
            set
            {
                SettingsService.Port = value;
                OnPropertyChanged("Port");
                (GetConnectionsCommand as AsyncCommand)?.RaiseCanExecuteChanged();
            }
        }

        /// <summary>
        /// Read-only pass-through with no change notification of its own; anything that alters the
        /// lock state must raise "Locked" and "LockedIcon" together.
        /// </summary>
        public bool Locked
        {
            get { return SettingsService.SettingsLocked; }
        }

        /// <summary>
        /// Chooses one of two glyph strings from Locked, so it is only current when raised
        /// alongside Locked.
        /// </summary>
        public string LockedIcon
        {
            get { return Locked ? "\ue897" : "\ue898"; }
        }

        /// <summary>
        /// A plain List rather than an observable collection: it is cleared and refilled in
        /// GetAvailableConnections and handed to the list page, and bound views get no change
        /// events from it.
        /// </summary>
        public List<DataConnection> DataConnections { get; private set; } = new List<DataConnection>();

        private DataConnection _selectedConnection;

        /// <summary>
        /// Read-only and never notified; the GetConnectionsCommand predicate and SynchDatabase both
        /// test it as an absolute URI.
        /// </summary>
        public string Host
        {
            get { return SettingsService.Host; }
        }

        public bool TraceLog
        {
            get { return SettingsService.Trace; }
            set
            {
                SettingsService.Trace = value;
                OnPropertyChanged("TraceLog");
            }
        }

        /// <summary>
        /// ToggleOnlineCommand writes false back through this setter when the server is unreachable
        /// and the user declines to continue, so the view is told of the change.
        /// </summary>
        public bool Online
        {
            get { return SettingsService.Online; }
            set
            {
                SettingsService.Online = value;
                OnPropertyChanged("Online");
            }
        }

        public bool LoginAutoSync
        {
            get { return SettingsService.LoginAutoSync; }
            set
            {
                SettingsService.LoginAutoSync = value;
                OnPropertyChanged("LoginAutoSync");
            }
        }

        public bool UseSoftwareKeyboard
        {
            get { return SettingsService.UseSoftwareKeyboard; }
            set
            {
                SettingsService.UseSoftwareKeyboard = value;
                OnPropertyChanged("UseSoftwareKeyboard");
            }
        }

        /// <summary>
        /// Assigning any value, including null or the same connection, also clears the stored
        /// LastUser, LastLanguage and LastArbeitsplatz; code that must keep those writes
        /// _selectedConnection directly, as the constructor does.
        /// </summary>
        public DataConnection SelectedConnection
        {
            get { return _selectedConnection; }
            set
            {
                _selectedConnection = value;
                SettingsService.SelectedConnection = _selectedConnection;
                SettingsService.LastUser = null;
                SettingsService.LastLanguage = null;
                SettingsService.LastArbeitsplatz = null;

                OnPropertyChanged("SelectedConnection");
            }
        }

        /// <summary>
        /// Invoked only after a sync has finished without an exception; it may be left null.
        /// </summary>
        public Action SyncCompletedAction { get; set; }

        public SettingsPageViewModel()
        {
            GetConnectionsCommand = new AsyncCommand(GetAvailableConnections, _ => Uri.IsWellFormedUriString(Host, UriKind.Absolute));
            SyncDatabaseCommand = new AsyncCommand(SynchDatabase);
            // Without a stored connection the command does nothing. The confirmation text and the
            // success message name the database file without its extension.
            DropDatabaseCommand = new AsyncCommand(async() =>
            {
                try
                {
                    if (SettingsService.SelectedConnection is not null)
                    {
                        string path = SettingsService.SelectedConnection.GetDatabaseFullFilePath();
                        string filename = Path.GetFileNameWithoutExtension(path);

                        if (await DialogService.ShowConfirmationDialogAsync(string.Format(AppResources.DropDatabaseQuestion, filename)))
                        {
                            // Clearing the SQLite pools and running the finalizers releases
                            // connections that still hold the file, so that the delete can go
                            // ahead.
                            SqliteConnection.ClearAllPools();
                            GC.Collect();
                            GC.WaitForPendingFinalizers();
                            // A file that is already gone is not treated as an error, and the
                            // success message is still shown.
                            if (File.Exists(path)) File.Delete(path);
                            ShowSuccess(string.Format(AppResources.DropDatabaseOK, filename));
                        }
                    }
                }
                catch (Exception ex)
                {
                    ShowError(ex.Message);
                }
            });

            // SyncDatabaseCommand has no CanExecute predicate, so this branch always runs. It
            // loads the stored connection into the field, leaving the last user, language and
            // Arbeitsplatz untouched.
            if (SyncDatabaseCommand.CanExecute(null))
            {
                _selectedConnection = SettingsService.SelectedConnection;
            }

            // Acts only when the settings are unlocked and Online is already true, so it checks a
            // switch that has just been turned on. When it is off or locked, nothing happens.
            ToggleOnlineCommand = new AsyncCommand(async () =>
            {
                try
                {
                    if (!SettingsService.SettingsLocked)
                    {
                        if (SettingsService.Online)
                        {
                            IHttpRequestProvider httpClient = Startup.ServiceProvider.GetService<IHttpRequestProvider>();
                            IHttpClientFactory httpClientFactory = Startup.ServiceProvider.GetRequiredService<IHttpClientFactory>();

                            bool online = false;
                            bool popup = false;
                            if (SettingsService.IsHostDefined())
                            {
                                try
                                {
                                    // The popup flag records whether the push succeeded, so
                                    // PopAsync runs only for a popup that is really shown. Any
                                    // exception from the push or the probe leaves online false.
                                    await PopupNavigation.Instance.PushAsync(new BusyPopupPage());
                                    popup = true;
                                    // Probes IpAdress:Port with a 5000 ms timeout.
                                    online = await CrossConnectivity.Current.IsRemoteReachable(SettingsService.IpAdress, SettingsService.Port, 5000);
                                }
                                catch (Exception)
                                {
                                }
                                finally
                                {
                                    if (popup) await PopupNavigation.Instance.PopAsync();
                                }

                                // Unreachable plus a declined dialog turns Online off again;
                                // confirming keeps it on. If no host is defined, nothing is probed
                                // and Online stays true.
                                if (!online && !(await DialogService.ShowConfirmationDialogAsync(AppResources.ServerNotAvailable + "\n" + AppResources.ConfirmationContinue)))
                                    Online = false;
                            }
                        }
                    }
                }
                catch (Exception ex)
                {
                    ShowError(ex.Message);
                }
            });

            // A tap while unlocked locks the settings and returns if the lock took. Otherwise it
            // opens the password page and waits on vm.ClosedTask until that page finishes. The
            // finally block refreshes the lock display even after an error.
            UnlockSettingsCommand = new AsyncCommand(async () =>
            {
                try
                {
                    if (!Locked)
                    {
                        SettingsService.LockSettings();
                        if (Locked) return;
                    }

                    SettingsPasswordViewModel vm = new() { Navigation = Navigation };
                    await Navigation.PushAsync(new SettingsPasswordPage(vm));
                    await vm.ClosedTask;
                }
                catch (Exception ex)
                {
                    ShowError(ex.Message);
                }
                finally
                {
                    OnPropertyChanged("Locked");
                    OnPropertyChanged("LockedIcon");
                }
            });
        }

        /// <summary>
        /// Lets the page re-read the lock state, for example when the page is shown again.
        /// </summary>
        public void RefreshView()
        {
            OnPropertyChanged("Locked");
            OnPropertyChanged("LockedIcon");
        }
        
        private async Task GetAvailableConnections()
        {
            try
            {
                if (!Locked)
                {
                    if (DataConnections.Any()) DataConnections.Clear();

                    IEnumerable<DataConnection> conns = await HttpRequestProvider.GetAsync<IEnumerable<DataConnection>>(Host + "/api/connections");
                    DataConnections.AddRange(conns);

                    DataTemplate template = Application.Current.Resources["DataConnection"] as DataTemplate;
                    DataConnection dataConn = await Navigation.NavigateToList<DataConnection>("Verbindungen", template, DataConnections);
                    // A cancelled list page returns null and leaves the current selection and the
                    // stored last values unchanged.
                    if (dataConn is not null)
                    {
                        // Going through the property also stores the connection and clears the
                        // last user, language and LastArbeitsplatz.
                        SelectedConnection = dataConn;
                    }
                }
            }
            catch (Exception ex)
            {
                ShowError(ex.Message);
            }
        }

        /// <summary>
        /// Does nothing, with no message, unless Host is an absolute URI and a connection is
        /// selected.
        /// </summary>
        private async Task SynchDatabase()
        {
            try
            {
                if (Uri.IsWellFormedUriString(Host, UriKind.Absolute) && SelectedConnection is not null)
                {
                    DbSyncService dbSyncProvider = new(Navigation);
                    await dbSyncProvider.SynchDatabase();

                    // The field is written back to the service only after the sync has finished,
                    // then the callback runs, then the success message names the synced database
                    // file.
                    SettingsService.SelectedConnection = _selectedConnection;
                    SyncCompletedAction?.Invoke();

                    string path = SettingsService.SelectedConnection.GetDatabaseFullFilePath();
                    string filename = Path.GetFileNameWithoutExtension(path);
                    ShowSuccess(string.Format(AppResources.DataSyncOK, filename));
                }
            }
            catch (Exception ex)
            {
                ShowError(ex.Message);
            }
        }

        /// <summary>
        /// Awaits the service's lock initialisation and then raises the lock display; a failure is
        /// shown and the display is left as it was.
        /// </summary>
        public async Task InitLockSettings()
        {
            try
            {
                await SettingsService.InitLockSettings();
                OnPropertyChanged("Locked");
                OnPropertyChanged("LockedIcon");
            }
            catch (Exception ex)
            {
                ShowError(ex.Message);
            }
        }
    }
}
