/*
 * Base view model that gives derived view models lazily resolved services, a navigation object,
 * coloured toast and snackbar messages, helpers for quantity and scale input, navigation bar
 * colouring and a database sync call. Services come from Startup.ServiceProvider on first access
 * and are cached in private fields. Navigation falls back to the current main page's navigation.
 * The message and colour methods read named colours from the application resources and show their
 * output on Application.Current.MainPage, so both must exist before these methods are called.
 */
using System;
using System.Threading.Tasks;
using System.Windows.Input;
using belnetor.Extensions.Data;
using belnetor.Extensions.DataSync;
using belnetor.Extensions.Http;
using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.Data.Services;
using belnetor.Mde.Next.Resources;
using belnetor.Mde.Next.Services;
using belnetor.Mde.Next.Views;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Logging;
using MvvmHelpers;
using Xamarin.CommunityToolkit.Extensions;
using Xamarin.CommunityToolkit.UI.Views.Options;
using Xamarin.Forms;

namespace belnetor.Mde.Next.ViewModels
{
    public class MdeBaseViewModel : BaseViewModel
    {
        /// <summary>
        /// ClosedTask exposes this source's task so callers can await the view model being closed.
        /// That task finishes only when something completes, faults or cancels the source, and
        /// ClosedTask is null if the field is set to null.
        /// </summary>
        internal TaskCompletionSource<object> _taskCompletionSource = new TaskCompletionSource<object>();
        public Task<object> ClosedTask => _taskCompletionSource?.Task;

        ISettingsService _settingsService = null;
        public ISettingsService SettingsService
        {
            get
            {
                // The service is resolved once and cached. If GetService returns null because
                // nothing is registered, the lookup is repeated on the next access; the other
                // service properties work the same way.
                if (_settingsService == null) _settingsService = Startup.ServiceProvider.GetService<ISettingsService>();
                return _settingsService;
            }
        }
        public bool Offline
        {
            // Reads through SettingsService on every access, so it always reflects the current
            // Online setting.
            get => !SettingsService.Online;
        }

        IHttpRequestProvider _httpRequestProvider = null;
        public IHttpRequestProvider HttpRequestProvider
        {
            get
            {
                if (_httpRequestProvider == null) _httpRequestProvider = Startup.ServiceProvider.GetService<IHttpRequestProvider>();
                return _httpRequestProvider;
            }
        }

        IDialogService _dialogService = null;
        public IDialogService DialogService
        {
            get
            {
                if (_dialogService == null) _dialogService = Startup.ServiceProvider.GetService<IDialogService>();
                return _dialogService;
            }
        }

        INavigation _navigation = null;
        public INavigation Navigation
        {
            get
            {
                // Captured on first read and kept afterwards, so a later change of MainPage does
                // not update it unless the setter or the INavigation constructor supplies another
                // one.
                if (_navigation == null) _navigation = Xamarin.Forms.Application.Current.MainPage.Navigation;
                return _navigation;
            }

            set => _navigation = value;
        }
        public Action<string> SetFocus { get; set; }
        public ICommand OfflineInfoCommand { get; set; }
        public MdeBaseViewModel()
        {
            // Each run builds and initializes a fresh SQLite sync provider from the current
            // settings to read the local bookmark. When there is a bookmark its LastSync is shown
            // in dd.MM.yyyy HH:mm:ss form.
            OfflineInfoCommand = new Command(() =>
            {
                // Info Zeitstempel letzte Synchro
                var db = new DbSyncProviderSqlite();
                db.Initialize(
                 SettingsService.DeviceService.GetLocalStoragePath(),
                 SettingsService.SelectedConnection,
                 SettingsService.Host,
                 SettingsService.AppName,
                 SettingsService.AppVersion,
                 HttpRequestProvider,
                 SyncItemsDefinition.SyncItems,
                 Startup.ServiceProvider.GetRequiredService<ILoggerFactory>().CreateLogger<DbSyncProviderSqlite>());
                var x = db.GetLocalBookmark();
                if (x != null) ShowInfo($"{AppResources.LastSyncDate} {x.LastSync.ToDateTime():dd.MM.yyyy HH:mm:ss}");
                else ShowInfo(AppResources.LastSyncKeine);
            });
        }
        /// <summary>
        /// Used when the caller already has a navigation object. The chained parameterless
        /// constructor still creates OfflineInfoCommand.
        /// </summary>
        public MdeBaseViewModel(INavigation nav) : this()
        {
            _navigation = nav;
        }

        public void ShowSuccess(string message)
        {
            // The Success, Error and Interactive resource keys must exist and hold Color values,
            // or the lookup or the cast throws before anything is shown.
            var toastOptions = new ToastOptions()
            {
                BackgroundColor = (Color)Xamarin.Forms.Application.Current.Resources["Success"],
                Duration = System.TimeSpan.FromMilliseconds(3000),
                MessageOptions = new MessageOptions()
                {
                    Foreground = Color.White,
                    Font = Xamarin.Forms.Font.SystemFontOfSize(16),
                    Message = message,
                    Padding = new Thickness(16)
                }
            };
            // The toast task is not awaited, so the method returns at once while the message stays
            // for 3 seconds. ShowInfo and ShowExclamation behave the same way, and ShowError shows
            // its toast for 5 seconds.
            Application.Current.MainPage.DisplayToastAsync(toastOptions).ConfigureAwait(false);

        }

        public void ShowError(string message)
        {
            var toastOptions = new ToastOptions()
            {
                BackgroundColor = (Color)Xamarin.Forms.Application.Current.Resources["Error"],
                Duration = System.TimeSpan.FromMilliseconds(5000),
                MessageOptions = new MessageOptions()
                {
                    Foreground = Color.White,
                    Font = Xamarin.Forms.Font.SystemFontOfSize(16),
                    Message = message,
                    Padding = new Thickness(16)
                }
            };

            // The system sound plays before the toast starts. This needs an IMediaHelper
            // implementation registered with DependencyService.
            var mediaHelper = Xamarin.Forms.DependencyService.Get<IMediaHelper>();
            mediaHelper.PlaySystemSound();

            Application.Current.MainPage.DisplayToastAsync(toastOptions).ConfigureAwait(false);
        }

        /// <summary>
        /// This method completes only after DisplaySnackBarAsync does. The Details button opens an
        /// error dialog with the longer details text, while the short message stays in the bar.
        /// </summary>
        public async System.Threading.Tasks.Task ShowErrorSnackbarAsync(string message, string details)
        {
            var snackOptions = new SnackBarOptions()
            {
                BackgroundColor = (Color)Xamarin.Forms.Application.Current.Resources["Error"],
                MessageOptions = new MessageOptions()
                {
                    Foreground = Color.White,
                    Font = Xamarin.Forms.Font.SystemFontOfSize(16),
                    Message = message,
                    Padding = new Thickness(16)
                },
                Duration = System.TimeSpan.FromMilliseconds(5000),
                Actions = new[] {new SnackBarActionOptions
                {
                    Text = AppResources.Details,
                    BackgroundColor = (Color) Xamarin.Forms.Application.Current.Resources["Error"],
                    ForegroundColor = Color.White,
                    Padding = new Thickness(16),
                    Action = async () =>
                    {
                        await DialogService.ShowErrorAsync(details);
                    }
                }}
            };

            var mediaHelper = Xamarin.Forms.DependencyService.Get<IMediaHelper>();
            mediaHelper.PlaySystemSound();

            await Application.Current.MainPage.DisplaySnackBarAsync(snackOptions);
        }

        public void ShowInfo(string message)
        {
            var toastOptions = new ToastOptions()
            {
                BackgroundColor = (Color)Xamarin.Forms.Application.Current.Resources["Interactive"],
                Duration = System.TimeSpan.FromMilliseconds(3000),
                MessageOptions = new MessageOptions()
                {
                    Foreground = Color.White,
                    Font = Xamarin.Forms.Font.SystemFontOfSize(16),
                    Message = message,
                    Padding = new Thickness(16)
                }
            };
            Application.Current.MainPage.DisplayToastAsync(toastOptions).ConfigureAwait(false);
        }

        public void ShowExclamation(string message)
        {
            var toastOptions = new ToastOptions()
            {
                BackgroundColor = Color.Yellow,
                Duration = System.TimeSpan.FromMilliseconds(3000),
                MessageOptions = new MessageOptions()
                {
                    Foreground = Color.Black,
                    Font = Xamarin.Forms.Font.SystemFontOfSize(16),
                    Message = message,
                    Padding = new Thickness(16)
                }
            };
            Application.Current.MainPage.DisplayToastAsync(toastOptions).ConfigureAwait(false);
        }

        /// <summary>
        /// Swaps comma and point to match the device's decimal separator, so "1,5" becomes "1.5" on
        /// a device that uses a point. Every occurrence is replaced. For any other separator, and
        /// for blank or null input, the text is returned unchanged. The result is wrapped in a
        /// completed Task so callers can await it.
        /// </summary>
        public Task<string> FormatMengeCurrentCulture(string menge)
        {
            if (string.IsNullOrWhiteSpace(menge))
                return Task.FromResult(menge);

            // decimalsymbol des aktuellen geräts (Locale)
            var currentDecimalSeparator = System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator;

            // Wenn Decimalsseperator auf dem Gerät ein Punkt ist, dann ersetze das Trennzeichen in der Menge durch einen Punkt 
            if (currentDecimalSeparator == ".")
                menge = menge.Replace(",", ".");
            if (currentDecimalSeparator == ",")
                menge = menge.Replace(".", ",");

            return Task.FromResult(menge);
        }

        public async Task<string> GetWaageInput(string input, decimal tara = 0)
        {
            var waageReply = await new WaageService(Navigation).HandleUserInput(input, tara);
            // With a null reply, or a reply of type Unknown, the typed input is returned
            // unchanged. An Error reply shows its message and returns null, and a null or zero net
            // weight returns null without a message. Otherwise the net weight is returned in
            // current-culture form, for example 12.5 as "12,5" under a culture that uses a comma.
            if (waageReply == null) return input;
            if (waageReply.MessageType != WaageMessageType.Unknown)
            {
                var storeTaraOnly = (waageReply.MessageType == WaageMessageType.Error || (waageReply.GewichtLesenReply?.Nettogewicht == null || waageReply.GewichtLesenReply?.Nettogewicht == 0));
                if (storeTaraOnly)
                {
                    if (waageReply.MessageType == WaageMessageType.Error)
                        ShowError(waageReply.Message);
                    return null;
                }
                else
                    return waageReply.GewichtLesenReply.Nettogewicht.ToString(System.Globalization.CultureInfo.CurrentCulture);
            }
            return input;
        }

        public void ChangeBarBackgroundColor(string colorHex = null)
        {
            // Requires MainPage to be a MainFlyoutPage whose Detail is a NavigationPage. Otherwise
            // one of the casts yields null and the later property access throws.
            var mainFlyoutPage = Application.Current.MainPage as MainFlyoutPage;
            var curPage = mainFlyoutPage.Detail as NavigationPage;

            // An explicit colour wins. Without one, a user with IstWartungBool gets the Error
            // colour and everyone else gets BlueDarkest on the next line. SettingsService.MdeUser
            // must be set whenever colorHex is blank.
            if (string.IsNullOrWhiteSpace(colorHex))
                if (SettingsService.MdeUser.IstWartungBool)
                    colorHex = ((Color)Xamarin.Forms.Application.Current.Resources["Error"]).ToHex();

            curPage.BarBackgroundColor = string.IsNullOrWhiteSpace(colorHex) ? (Color)Xamarin.Forms.Application.Current.Resources["BlueDarkest"] : Color.FromHex(colorHex);

        }

        public async Task SyncDatabase(bool checkAutoSync)
        {
            // With checkAutoSync true the sync runs only if LoginAutoSync is on; with false it
            // always runs.
            if (checkAutoSync && !SettingsService.LoginAutoSync) return;

            var dbSyncProvider = new DbSyncService(Navigation);
            await dbSyncProvider.SynchDatabase();

            // Reached only when SynchDatabase completes without throwing. The success text gets
            // the database file name without folder or extension, so a path ending in mde.db3
            // gives mde.
            var path = SettingsService.SelectedConnection.GetDatabaseFullFilePath(DatabaseEngine.Sqlite);
            var filename = System.IO.Path.GetFileNameWithoutExtension(path);
            // The toast is raised through a new instance that shares this Navigation.
            new MdeBaseViewModel(Navigation).ShowSuccess(string.Format(AppResources.DataSyncOK, filename));
        }

    }
}
