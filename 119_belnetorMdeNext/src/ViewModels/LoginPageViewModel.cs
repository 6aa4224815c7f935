/*
 * Drives the login screen of the mobile data-entry app, binding user name, password, workplace and
 * connection to the page and exposing commands for login, user and workplace selection, connection
 * switching and password change. Users are found in the local database by typed name or by card
 * numbers read from an NFC tag, then checked by password unless the card alone is accepted. A
 * successful login fires a validated login event, stores the user and workplace in
 * SettingsService, records the device, builds the document-type start page and starts a database
 * sync. Card numbers and the NFC flag are shared state that each user lookup consumes and resets.
 */
using belnetor.Extensions.Data;
using belnetor.Extensions.Data.Encryption;
using belnetor.Mde.Next.Builders;
using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.DataProviders;
using belnetor.Mde.Next.Resources;
using belnetor.Mde.Next.Services;
using belnetor.Mde.Next.Tools;
using belnetor.Mde.Next.Validators;
using belnetor.Mde.Next.Views;
using Dapper;
using Microsoft.Data.Sqlite;
using Microsoft.Extensions.DependencyInjection;
using MvvmHelpers.Commands;
using MvvmHelpers.Interfaces;
using Plugin.Connectivity;
using Plugin.NFC;
using Rg.Plugins.Popup.Services;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Input;
using Xamarin.Forms;

namespace belnetor.Mde.Next.ViewModels
{
    /// <summary>
    /// Holds login form state. Most work happens in the command lambdas set up in the parent-taking
    /// constructor, which all funnel into SubmitUserData and GetUserItem.
    /// </summary>
    public class LoginPageViewModel : MdeBaseViewModel
    {
        /// <summary>
        /// Candidate card numbers for the next user lookup, filled from an NFC tag or from the
        /// typed user name and emptied after each lookup.
        /// </summary>
        private List<string> _kartennummern;
        private readonly MainFlyoutPage _parent;

        private string _userName;
        private bool _userByNFC;
        private string _arbeitsplatz;
        private MdeArbeitsplatzItem _arbeitsplatzItem;

        private string _password;
        private string _newPassword;

        private string _confirmNewPassword;
        private bool _loginAutoSync;
        private string _selectedConnectionName;

        public IAsyncCommand LoginCommand { get; set; }

        public IAsyncCommand SubmitUserCommand { get; set; }

        public IAsyncCommand SubmitArbeitsplatzCommand { get; set; }
        public IAsyncCommand GetLocalConnectionsCommand { get; }

        public IAsyncCommand SelectLocalUsersCommand { get; }

        public IAsyncCommand SwitchArbeitsplatzCommand { get; }
        public IAsyncCommand ChangePasswordCommand { get; set; }
        public IAsyncCommand SubmitNewPasswordCommand { get; set; }
        public ICommand FocusCommand { get; set; }

        /// <summary>
        /// Remembers whether NFC listening is active, so SwitchNFC skips a start or stop that would
        /// repeat the current state.
        /// </summary>
        private bool _NfcOn { get; set; }

        public string UserName
        {
            get => _userName;
            set
            {
                _userName = value;
                OnPropertyChanged(nameof(UserName));
            }
        }
        public bool UserByNFC
        {
            get => _userByNFC;
            set
            {
                _userByNFC = value;
                OnPropertyChanged(nameof(UserByNFC));
            }
        }
        public string Arbeitsplatz
        {
            get => _arbeitsplatz;
            set
            {
                _arbeitsplatz = value;
                OnPropertyChanged(nameof(Arbeitsplatz));
            }
        }

        /// <summary>
        /// Setting the item also copies its name into Arbeitsplatz, saves it as LastArbeitsplatz
        /// and, when a user is logged in, onto that user. Assigning null clears all three, so a
        /// failed lookup also wipes the remembered workplace.
        /// </summary>
        public MdeArbeitsplatzItem ArbeitsplatzItem
        {
            get => _arbeitsplatzItem;
            set
            {
                _arbeitsplatzItem = value;
                if (_arbeitsplatzItem != null) Arbeitsplatz = _arbeitsplatzItem.Arbeitsplatz;
                else Arbeitsplatz = null;
                SettingsService.LastArbeitsplatz = Arbeitsplatz;
                if (SettingsService.MdeUser != null) SettingsService.MdeUser.Arbeitsplatz = Arbeitsplatz;
                OnPropertyChanged("ArbeitsplatzItem");
                OnPropertyChanged("Arbeitsplatz");
            }
        }


        /// <summary>
        /// Created on first read, so GetUserItem can call Any and Add on it without a null check.
        /// </summary>
        public List<string> Kartennummern
        {
            get
            {
                if (_kartennummern == null) _kartennummern = new List<string>();
                return _kartennummern;
            }

            set
            {
                _kartennummern = value;
                OnPropertyChanged("Kartennummern");
            }
        }

        public string Password
        {
            get => _password;
            set
            {
                _password = value;
                OnPropertyChanged(nameof(Password));
            }
        }

        public string NewPassword
        {
            get => _newPassword;
            set
            {
                _newPassword = value;
                OnPropertyChanged(nameof(NewPassword));
            }
        }

        public string ConfirmNewPassword
        {
            get => _confirmNewPassword;
            set
            {
                _confirmNewPassword = value;
                OnPropertyChanged(nameof(ConfirmNewPassword));
            }
        }


        public bool LoginAutoSync
        {
            get => _loginAutoSync;
            set
            {
                _loginAutoSync = value;
                OnPropertyChanged(nameof(LoginAutoSync));
            }
        }

        public string SelectedConnectionName
        {
            get => _selectedConnectionName;
            set
            {
                _selectedConnectionName = value;
                OnPropertyChanged(nameof(SelectedConnectionName));
            }
        }

        public bool SettingsDefined => SettingsService.IsDatabaseDefined() && SettingsService.IsHostDefined();

        public LoginPageViewModel()
        {

        }
        /// <summary>
        /// Clears SettingsService.MdeUser so the page always starts logged out. LoginCommand is
        /// assigned after SubmitArbeitsplatzCommand, but that lambda only reads LoginCommand when
        /// it runs, after the constructor is done.
        /// </summary>
        public LoginPageViewModel(MainFlyoutPage parent)
        {
            _parent = parent;
            Kartennummern = new List<string>();
            SelectedConnectionName = SettingsService.SelectedConnection.Name;
            SettingsService.MdeUser = null;
            SelectLocalUsersCommand = new AsyncCommand(async () =>
            {
                try
                {
                    // Lists active users (Aktiv = -1), leaving out maintenance users (IstWartung =
                    // -1); a null IstWartung counts as 0, so those users stay in the list.
                    var sql = "select * from abaMdeUser where Aktiv = -1 and isnull(IstWartung, 0) != -1 order by UserName ASC";
                    // SQLite has no isnull function, so the SQL Server spelling is swapped for its
                    // ifnull equivalent.
                    if (SettingsService.LocalConnection.DBEngine() == DatabaseEngine.SQLite) sql = sql.Replace("isnull(", "ifnull(");
                    var users = SettingsService.LocalConnection.Query<MdeUserItem>(sql);
                    if (!users.Any())
                    {
                        ShowInfo(AppResources.ErrorNoActiveUser);
                        return;
                    }
                    // Only fills in the user name from the picker; the password check and login
                    // still happen on submit.
                    var user = await SelectLocalUser(users);
                    if (user != null) UserName = user.UserName;
                }
                catch (Exception ex)
                {
                    ShowError(ex.Message);
                }
            });
            SwitchArbeitsplatzCommand = new AsyncCommand(async () =>
            {
                try
                {
                    var arbeitsplatz = await new MdeArbeitsplaetzeDataProvider(Navigation).SelectArbeitsplatz();
                    if (arbeitsplatz == null) return;
                    ArbeitsplatzItem = arbeitsplatz;
                }
                catch (Exception ex)
                {
                    ShowError(ex.Message);
                }
            });
            // Logs in, then reopens the user's last saved document, if any. The document type is
            // looked up by its Kennzeichen and the current Mandant.
            SubmitUserCommand = new AsyncCommand(async () =>
            {
                try
                {
                    var user = await SubmitUserData();
                    if (user == null) return;
                    var erfassungRestoreService = Startup.ServiceProvider.GetService<IErfassungRestoreService>();
                    var letzterBeleg = await erfassungRestoreService.Load(user.UserName);
                    if (letzterBeleg != null)
                    {
                        var belegart = MdeBelegartenData.Get(SettingsService.LocalConnection,
                            null, new Dictionary<string, object>() { { nameof(MdeBelegartenItem.Kennzeichen), letzterBeleg.MdeBelegkennzeichen }, { "Mandant", SettingsService.SelectedConnection.ManId } }).FirstOrDefault();
                        // Bit 8 of MengenVorschlagModus asks for the type's article list to be
                        // reloaded first, e.g. mode 12 gives 12 & 8 = 8 and reloads, while mode 4
                        // gives 0 and keeps the list as it is.
                        if (belegart != null && (belegart.MengenVorschlagModus & 8) != 0)
                        {
                            belegart.Artikeln.Clear();
                            belegart.Artikeln.AddRange(await new BelegartenArtikelDataProvider(Navigation).Get(belegart.Kennzeichen));
                        }
                        MdeBuilderFactory.GetMdeBuilder(Navigation, belegart);
                    }
                }
                catch (Exception ex)
                {
                    ShowError(ex.Message);
                }
            });

            // Checks the server time and the typed workplace first, then runs the normal login, so
            // a workplace that cannot be found blocks the login.
            SubmitArbeitsplatzCommand = new AsyncCommand(async () =>
            {
                try
                {
                    var arbeitsplatz = await SubmitArbeitsplatzData();
                    if (arbeitsplatz == null) return;

                    await LoginCommand.ExecuteAsync();
                }
                catch (Exception ex)
                {
                    ShowError(ex.Message);
                }
            });


            // Performs the login without restoring a document. A SQLite error shows its own
            // message, a timeout shows the server-unavailable text, and any other failure shows
            // only the generic login error.
            LoginCommand = new AsyncCommand(async () =>
            {
                try
                {
                    var user = await SubmitUserData();
                    if (user == null) return;
                }
                catch (SqliteException ex)
                {
                    ShowError(ex.Message);
                }
                catch (TimeoutException)
                {
                    ShowError(AppResources.ServerNotAvailable);
                }
                catch
                {
                    ShowError(AppResources.ErrorUserLogin);
                }
            });

            // Lets the user pick another local connection. Last user, last workplace and the form
            // fields are cleared afterwards because they belong to the previous connection;
            // cancelling the picker changes nothing.
            GetLocalConnectionsCommand = new AsyncCommand(async () =>
            {
                try
                {
                    var conns = SettingsService.GetLocalConnections();
                    var template = Application.Current.Resources["DataConnection"] as DataTemplate;
                    var dataConn = await Navigation.NavigateToList<DataConnection>("Verbindungen", template, conns);
                    if (dataConn == null) return;
                    SettingsService.SelectedConnection = dataConn;
                    SelectedConnectionName = SettingsService.SelectedConnection.Name;
                    SettingsService.LastUser = "";
                    SettingsService.LastArbeitsplatz = "";
                    UserName = "";
                    Password = "";
                    Arbeitsplatz = "";
                }
                catch (Exception ex)
                {
                    ShowError(ex.Message);
                }
            });
            // Opens the password page only once a user name has been entered, since the change is
            // applied to that user.
            ChangePasswordCommand = new AsyncCommand(async () =>
            {
                if (String.IsNullOrWhiteSpace(UserName))
                {
                    ShowInfo(AppResources.CaptionSelectUser);
                    return;
                }
                await Navigation.PushAsync(new ChangePasswordPage(this));
            });

            SubmitNewPasswordCommand = new AsyncCommand(async () =>
            {
                try
                {
                    if (string.IsNullOrWhiteSpace(UserName))
                    {
                        ShowInfo(AppResources.CaptionSelectUser);
                        return;
                    }
                    // An empty new or confirm entry is replaced by the encrypted form of an empty
                    // string, so two empty fields still compare equal and that encrypted value is
                    // what gets stored.
                    if (string.IsNullOrEmpty(NewPassword)) NewPassword = TrippleDESCSP.EncryptText("");
                    if (string.IsNullOrEmpty(ConfirmNewPassword)) ConfirmNewPassword = TrippleDESCSP.EncryptText("");
                    if (NewPassword != ConfirmNewPassword)
                    {
                        ShowInfo(AppResources.PasswordDoesNotMatch);
                        return;
                    }
                    var prms = new Dictionary<string, object>() { { nameof(MdeUserItem.UserName), UserName } };
                    // The user is matched by name regardless of case, but only if active.
                    var user = SettingsService.LocalConnection.SelectByClause<MdeUserItem>(prms,null, "lower(UserName) = lower(@UserName) and Aktiv = -1").FirstOrDefault();
                    if (user == null)
                    {
                        ShowInfo(AppResources.ErrorUserLogin);
                        return;
                    }
                    // Blank stored and typed old passwords are both turned into "" so they match
                    // each other; any other pair must match exactly, including case.
                    if (string.IsNullOrWhiteSpace(user.Password)) user.Password = "";
                    if (string.IsNullOrWhiteSpace(Password)) Password = "";
                    if (!string.Equals(user.Password, Password))
                    {
                        ShowInfo(AppResources.ErrorUserLogin);
                        return;
                    };
                    user.Password = NewPassword;
                    // The form's password is replaced with the new one, so a login from this same
                    // form right after the change succeeds without retyping.
                    Password = NewPassword;
                    await new MdeUserDataProvider(Navigation).Save(user);
                    await Navigation.PopAsync();
                }
                catch (Exception ex)
                {
                    ShowError(ex.Message);
                }
            });

            FocusCommand = new Command(() =>
            {
                // Passes null as the focus target; SubmitUserData passes "pass" to aim at the
                // password field.
                SetFocus?.Invoke(null);
            });
        }

        /// <summary>
        /// Restores the auto-sync flag, last user and last workplace when the page opens. The user
        /// is restored first so the UI language is set before the workplace lookup, and any failure
        /// is ignored so the page still opens with empty fields.
        /// </summary>
        public async Task InitializeLastLoginDataAsync()
        {
            try
            {
                LoginAutoSync = SettingsService.LoginAutoSync;
                await InitUserItem();
                await InitArbeitsplatzItem();
            }
            catch
            {
            }
        }

        /// <summary>
        /// NFC is only used on Android and only when the device supports it. Legacy is set before
        /// IsSupported is read. Before subscribing, the handler is removed and then added again, so
        /// repeated calls leave one subscription. If starting or stopping throws, the error is
        /// ignored and _NfcOn keeps its old value.
        /// </summary>
        public void SwitchNFC(bool on)
        {
            if (Device.RuntimePlatform != "Android") return;
            CrossNFC.Legacy = false;
            if (!CrossNFC.IsSupported) return;
            if (on == _NfcOn) return;
            if (on)
            {
                try
                {
                    CrossNFC.Current.OnMessageReceived -= OnNFCMessageReceived;
                    CrossNFC.Current.OnMessageReceived += OnNFCMessageReceived;
                    CrossNFC.Current.StartListening();
                    _NfcOn = true;
                }
                catch (Exception)
                {
                }
            }
            else
            {
                try
                {
                    CrossNFC.Current.OnMessageReceived -= OnNFCMessageReceived;
                    CrossNFC.Current.StopListening();
                    _NfcOn = false;
                }
                catch (Exception)
                {
                }
            }
        }

        private async void OnNFCMessageReceived(ITagInfo tagInfo)
        {
            try
            {
                if (tagInfo == null) return;
                // Collects the tag's non-blank record texts in lower case, duplicates removed, and
                // then appends the serial number. For example, records "ABC", "abc" and "" with
                // serial "04A1" give ["abc", "04a1"].
                var msgs = tagInfo.Records != null ? tagInfo.Records.Where(a => !String.IsNullOrWhiteSpace(a.Message))
                    .Select(a => a.Message.ToLower()).Distinct().ToList() : new List<string>();
                msgs.Add(tagInfo.SerialNumber.ToLower());
                if (!msgs.Any()) return;
                this.Kartennummern = msgs;
                // The user name is cleared so that only the card numbers drive the lookup, and
                // UserByNFC marks the found user as card-loaded before the full submit runs.
                UserName = null;
                UserByNFC = true;
                await SubmitUserCommand.ExecuteAsync();
            }
            catch (Exception)
            {

            }
        }

        /// <summary>
        /// Reloads the remembered workplace by name. If it no longer exists, the provider's null
        /// goes through the ArbeitsplatzItem setter and clears the remembered value.
        /// </summary>
        private async Task InitArbeitsplatzItem()
        {
            try
            {
                Arbeitsplatz = SettingsService.LastArbeitsplatz;
                if (string.IsNullOrWhiteSpace(Arbeitsplatz)) return;
                ArbeitsplatzItem = await new MdeArbeitsplaetzeDataProvider(Navigation).Get(Arbeitsplatz);
            }
            catch
            {

            }
        }

        private async Task InitUserItem()
        {
            UserName = SettingsService.LastUser;
            var userItem = await GetUserItem();
            // When no matching user is found, the UI language falls back to the last one used.
            SettingsService.SetCultutreInfo(userItem?.Sprache ?? SettingsService.LastLanguage, HttpRequestProvider, () => _parent.MenuPage.UpdatePropertyChange());
        }


        /// <summary>
        /// Finds active users whose card number is in Kartennummern or whose name equals UserName,
        /// ignoring case. Returns null when neither is given or nothing matches, returns a single
        /// match directly, and shows a picker when there are several.
        /// </summary>
        private async Task<MdeUserItem> GetUserItem()
        {
            if (string.IsNullOrWhiteSpace(UserName) && !Kartennummern.Any()) return null;
            try
            {
                // With no card read, the typed name also counts as a card number, so typing a card
                // number into the name field finds its owner.
                if (!Kartennummern.Any() && !string.IsNullOrWhiteSpace(UserName)) Kartennummern.Add(UserName.ToLower());
                var prms = new Dictionary<string, object>() { {"Kartennummern",Kartennummern },{nameof(MdeUserItem.UserName),UserName } };
                var clause = "(lower(Kartennummer) in @Kartennummern or lower(UserName) = lower(@UserName)) and Aktiv = -1";
                var users = SettingsService.LocalConnection.SelectByClause<MdeUserItem>(prms, null, clause);
                if (users == null || !users.Any()) return null;
                if (users.Count() == 1)
                {
                    if (UserByNFC) users.FirstOrDefault().LoadedByKartennummer = true;
                    return users.FirstOrDefault();
                }

          // Awaited inside the try, so the finally below runs only after the picker closes and
          // UserByNFC is still set while SelectLocalUser marks the chosen user.
          return await SelectLocalUser(users);

            }
            catch (Exception)
            {
                throw;
            }
            finally
            {
                // Runs on every exit, so each NFC read or typed name applies to one lookup only.
                Kartennummern.Clear();
                UserByNFC = false;
            }
        }

        /// <summary>
        /// A maintenance user with a blank password is always rejected. For anyone else, blank
        /// passwords on both sides are turned into "" and must match exactly. This also rewrites
        /// the user's and the form's blank passwords to "".
        /// </summary>
        private bool ValidateMdeUser(MdeUserItem mdeUser)
        {
            if (mdeUser == null) return false;
            if (mdeUser.IstWartungBool && string.IsNullOrWhiteSpace(mdeUser.Password)) return false;
            if (string.IsNullOrWhiteSpace(mdeUser.Password)) mdeUser.Password = "";
            if (string.IsNullOrWhiteSpace(Password)) Password = "";
            return mdeUser.Password == Password;
        }

        /// <summary>
        /// The server time must be in sync before the workplace is looked up. A found workplace
        /// goes through the ArbeitsplatzItem setter, which saves it as the last workplace.
        /// </summary>
        private async Task<MdeArbeitsplatzItem> SubmitArbeitsplatzData()
        {
            var serverTimeVal = await new DateTimeServerSyncValidator().ValidateAsync(null, DateTime.Now);
            if (serverTimeVal.Type != ValidationMessageType.Valid)
            {
                ShowError(serverTimeVal.Message);
                return null;
            }
            var ap = await new MdeArbeitsplaetzeDataProvider(Navigation).Get(Arbeitsplatz);
            if (ap == null)
            {
                ShowInfo(AppResources.ErrorArbeitsplatzNotDefined);
                return null;
            }
            ArbeitsplatzItem = ap;
            return ap;
        }

        /// <summary>
        /// Runs the whole login and returns the user, or null when the login stops at any step.
        /// </summary>
        private async Task<MdeUserItem> SubmitUserData()
        {

            if (SettingsService.Online)
            {
                // The server time check only runs when online mode is on and the host answers
                // within 5000 ms; offline or unreachable, the login continues without it.
                var online = await CrossConnectivity.Current.IsRemoteReachable(SettingsService.IpAdress, SettingsService.Port, 5000);
                if (online)
                {
                    var serverTimeVal = await new DateTimeServerSyncValidator().ValidateAsync(null, DateTime.Now);
                    if (serverTimeVal.Type != ValidationMessageType.Valid)
                    {
                        ShowError(serverTimeVal.Message);
                        return null;
                    }
                }
            }
            var user = await GetUserItem();
            // Users found by card skip the password check; all others must pass ValidateMdeUser.
            if (user == null || (!user.LoadedByKartennummer && !ValidateMdeUser(user)))
            {
                ShowInfo(AppResources.ErrorUserLogin);
                return null;
            }

            //Event LogIn
            var mdeBuilderDummy = new MdeBelegBuilderBase(Navigation, new MdeBelegartenItem() { Kennzeichen = "UL", Bezeichnung = "User Login" });
            mdeBuilderDummy.InitBelegTest();
            // A throwaway builder for a "UL" document type is used only to send a SubmitUserLogin
            // event carrying the user and workplace. If ValidateEvent rejects it, the login stops
            // with no further message here.
            var request = mdeBuilderDummy._belegartenEventsService.GetRequest(mdeBuilderDummy, null);
            request.EventName = $"{BelegartenSubmitEvents.SubmitUserLogin}";
            request.MdeErfasser = user.UserName;
            request.Arbeitsplatz = Arbeitsplatz;
            if (! await mdeBuilderDummy.ValidateEvent(request))
            {
                return null;
            }

            UserName = user.UserName;
            SettingsService.SetCultutreInfo(user.Sprache, HttpRequestProvider, () => _parent.MenuPage.UpdatePropertyChange());

            // A card read without AutoAnmeldung only fills in the name and moves focus to the
            // password field. The next submit looks the user up by that name and checks the
            // password.
            if (user.LoadedByKartennummer && !user.AutoAnmeldung)
            {
                UserName = user.UserName;
                SetFocus?.Invoke("pass");
                return null;
            }

            // From here the user counts as logged in: the session user, language dictionaries,
            // last user, auto-sync flag and workplace are stored, and NFC listening is stopped.
            SettingsService.MdeUser = user;
            SettingsService.Dictionaries = DictionaryData.Get(SettingsService.LocalConnection, null, user.Sprache).ToList();

            SettingsService.LastUser = user.UserName;
            SettingsService.LoginAutoSync = LoginAutoSync;
            SelectedConnectionName = SettingsService.SelectedConnection.Name;
            SettingsService.LastArbeitsplatz = Arbeitsplatz;
            SettingsService.MdeUser.Arbeitsplatz = Arbeitsplatz;
            Kartennummern.Clear();
            SwitchNFC(false);

            // Must run after MdeUser is set, because the device record reads the user name from
            // it.
            await SaveGeraeteItem();

            belnetor.Mde.Next.Data.DatabaseState.Init(SettingsService.SelectedConnection.GetDbConnection(DatabaseEngine.SQLite));
            //Laden der Erfassungsmaske

            var belegarten = MdeBelegartenAnzeigeGruppeData.Get(SettingsService.LocalConnection, null, SettingsService.Mandant, SettingsService.MdeUser.UserName, SettingsService.MdeUser.Arbeitsplatz);
            // The Mandant setting read with this key gives the number of columns for the start
            // page; if it is missing or not an integer, TryParse leaves countColumns at 0.
            var manProp = await new MandantenDataProvider(Navigation).Get(250200497);
            int.TryParse(manProp?.Wert, out int countColumns);
            var page = new BelegartenAnzeigeGruppePage(_parent);
            page.InitLayout(belegarten.ToList(), countColumns);
            await _parent.LookUpDetailPage(page);

            (Application.Current as App)?.UserActivityService.Start(user.LogOffMinutes);

            // Sync runs after the start page is shown, which makes it the last step before the
            // user is returned.
            await SyncDatabase(true);
            return user;

        }
        /// <summary>
        /// Records this device's app version and name, IP address, machine id, current user and
        /// login time, with milliseconds removed.
        /// </summary>
        private async Task SaveGeraeteItem()
        {
            var device = new MDEGeraeteItem()
            {
                AppVersion = SettingsService.AppVersion,
                AppName = SettingsService.AppName,
                IpAddress = SettingsService.DeviceService.IpAdress(),
                MachineID = SettingsService.DeviceService.MachineId(),
                Bearbeiter = SettingsService.MdeUser.UserName,
                DatumLetzteAnmeldung = DateTime.Now.StripMilliseconds()
            };
            await new MdeGeraeteDataProvider(Navigation).Save(device);
        }
        /// <summary>
        /// Shows the given users in a filterable list page and waits for a choice. Returns null if
        /// nothing is chosen; otherwise copies the name into the form and switches the UI language
        /// to the user's language.
        /// </summary>
        private async Task<MdeUserItem> SelectLocalUser(IEnumerable<MdeUserItem> users)
        {
            var dt = Application.Current.Resources["User"] as DataTemplate;
            var vm = new ListViewWithFilterViewModel<MdeUserItem>(Navigation)
            {
                Title = AppResources.CaptionSelectUser,
                ItemTemplate = dt,
                SearchCaption = AppResources.CaptionFilter,
                GetDataFunction = async (int p, int ps) => await Task.FromResult(new SearchResult<MdeUserItem>() { TotalItems = users.Count(), Items = users })
            };
            // Case-insensitive substring match on the user name, e.g. filter "adm" matches
            // "ADMIN2".
            vm.FilterFunction = (MdeUserItem a) => a.UserName.ToUpper().Contains(vm.Filter.ToUpper());
            vm.ItemSelectedCommand = new AsyncCommand(async () =>
            {
                // A second tap before the page closes is ignored, so the page is not popped twice.
                if (vm._itemSubmitted) return;
                vm._itemSubmitted = true;
                await Navigation.PopAsync();
                vm.SetResult(vm.SelectedObject);
            });
            await vm.GetDataCommand.ExecuteAsync();
            await Navigation.PushAsync(new ListViewWithFilterPage(vm));
            var selecterUser = (MdeUserItem)await vm.ClosedTask;
            if (selecterUser == null) return null;
            // A user picked after an NFC read counts as card-loaded, just like a single card match
            // in GetUserItem.
            if (UserByNFC) selecterUser.LoadedByKartennummer = true;
            UserName = selecterUser.UserName;
            SettingsService.SetCultutreInfo(selecterUser.Sprache, HttpRequestProvider, () => _parent.MenuPage.UpdatePropertyChange());
            return selecterUser;
        }
    }
}
