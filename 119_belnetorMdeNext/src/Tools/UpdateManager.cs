/*
 * Wraps the update service for version checks and the APK download. Each server call builds a
 * fresh UpdateService and initialises it with the app name, the app version and the inherited HTTP
 * request provider. Each one also turns the device idle timer back on in a finally block, whether
 * the call succeeds or throws. IsNewVesrsionExist adds a user confirmation on top of the APK
 * version check, and ValidateClientVersionToServerVersion turns a server version mismatch into a
 * message string.
 */
using belnetor.Mde.Next.Resources;
using belnetor.Mde.Next.Services;
using System;
using System.Threading;
using System.Threading.Tasks;
using Xamarin.Forms;

namespace belnetor.Mde.Next.Tools
{
    public class UpdateManager : BaseDataProvider
    {
        private readonly INavigation _navigation = null;

        public UpdateManager(INavigation navigation) : base(navigation)
        {
            this._navigation = navigation;
        }

        /// <summary>
        /// Returns true only when the server reports a non-empty APK version that differs from the
        /// app version and the user confirms the prompt.
        /// </summary>
        public async Task<bool> IsNewVesrsionExist()
        {
            var exist = false;
            var serverVersion = await GetServerVersionAPK();

            if (string.IsNullOrEmpty(serverVersion))
                return exist;

            var myVersion = SettingsService.AppVersion;
            // This is plain string inequality, not an ordering. A server version older than the
            // app, or one written differently such as "1.0" against "1.0.0", also counts as new.
            var newVersion = myVersion != serverVersion;

            if (newVersion)
                newVersion = await DialogService.ShowConfirmationDialogAsync(AppResources.NewMdeVersion + "\n " + AppResources.NewMdeVersionQuestion);

            if (newVersion)
                exist = true;
            else
                exist = false;

            return exist;
        }

        /// <summary>
        /// Returns null when the versions fit or cannot be compared, otherwise a formatted error
        /// message.
        /// </summary>
        public async Task<string> ValidateClientVersionToServerVersion()
        {
            try
            {
                // Geräteversion prüfen 26xy, ServerVersion 26aa.x.x.x
                var geraeteVersion = SettingsService.AppVersion.Split('.');
                var serverVersion = await GetServerVersion();

                // An empty server version is reported with "< 2604" as the server side. Building
                // that message reads the device's second segment, so the app version needs at
                // least one dot here.
                if (string.IsNullOrWhiteSpace(serverVersion))
                    return string.Format(AppResources.ErrDeviceVersionServerVersion, geraeteVersion[1], "< 2604");

                var serverVersionSplitted = serverVersion.Split('.');

                // Only the second dot-separated segment is compared, and only when both strings
                // have at least three segments. For example, device "1.2604.3" against server
                // "8.2605.0.1" compares "2604" with "2605" and returns the mismatch message.
                if (serverVersionSplitted.Length >= 3 && geraeteVersion.Length >= 3)
                {
                    var deviceShortNextVersion = geraeteVersion[1];
                    var serverShortNextVersion = serverVersionSplitted[1];

                    if (serverShortNextVersion != deviceShortNextVersion)
                        return string.Format(AppResources.ErrDeviceVersionServerVersion, geraeteVersion[1], serverVersionSplitted[1]);
                }
            }
            catch
            {
                throw;
            }
            finally
            {
                // Idle wieder freischalten
                SettingsService.DeviceService.SwitchIdleTimer(true);
            }

            return null;
        }

        public async Task<string> GetServerVersion()
        {
            var version = string.Empty;
            try
            {
                UpdateService um = new UpdateService(_navigation);
                um.Initialize(SettingsService.AppName, SettingsService.AppVersion, HttpRequestProvider);

                version = await um.GetMdeNextServerVersion();
            }
            catch
            {
                throw;
            }
            finally
            {
                // Idle wieder freischalten
                SettingsService.DeviceService.SwitchIdleTimer(true);
            }

            return version;
        }

        public async Task<string> GetServerVersionAPK()
        {
            var version = string.Empty;
            try
            {
                UpdateService um = new UpdateService(_navigation);
                um.Initialize(SettingsService.AppName, SettingsService.AppVersion, HttpRequestProvider);

                version = await um.GetServerVersionAPK();
            }
            catch
            {
                throw;
            }
            finally
            {
                // Idle wieder freischalten
                SettingsService.DeviceService.SwitchIdleTimer(true);
            }

            return version;
        }

        /// <summary>
        /// Download progress is reported to the given IProgress, and the token is passed straight
        /// to UpdateService.DownloadAPK.
        /// </summary>
        public async Task DownloadAPK(IProgress<float> progress, CancellationToken cancellationToken = default)
        {
            try
            {
                UpdateService um = new UpdateService(_navigation);
                um.Initialize(SettingsService.AppName, SettingsService.AppVersion, HttpRequestProvider);

                await um.DownloadAPK(progress, cancellationToken);

            }
            catch
            {
                throw;
            }
            finally
            {
                // Idle wieder freischalten
                SettingsService.DeviceService.SwitchIdleTimer(true);
            }
        }
    }
}
