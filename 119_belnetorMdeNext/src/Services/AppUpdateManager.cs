/*
 * Checks the server for a newer app version and installs it if the user agrees.
 * CheckForUpdatesAsync asks a VersionsService for the latest version of the current platform and
 * stores the installed version under the "CurrentVersion" preference the first time. It then
 * compares the two versions and asks the user. On a yes it fetches the package path under a busy
 * popup and hands it to the update service. Any exception ends the whole check without a message.
 */
using Rg.Plugins.Popup.Pages;
using System;

using System.Threading.Tasks;
using belnetor.Mde.Next.Views;
using Xamarin.Essentials;
using Xamarin.Forms;
using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.Resources;

namespace belnetor.Mde.Next.Services
{
    public class AppUpdateManager : IAppUpdateManager
    {
        private readonly VersionsService _versionsService;
        private readonly IUpdateService _updateService;

        public AppUpdateManager(IUpdateService updateService)
        {
            _updateService = updateService;
        }

        public async Task CheckForUpdatesAsync()
        {
            try
            {
                // Every runtime platform other than "Android" is treated as Windows, so an iOS
                // device would query the Windows version.
                var plattform = (Device.RuntimePlatform == "Android") ? Platform.Android : Platform.Windows;

                var latestVersion = await new VersionsService(Xamarin.Forms.Application.Current.MainPage.Navigation).GetLatestVersionAsync(plattform);

                if (latestVersion == null) return;
                var currentVersion = _updateService.GetCurrentlyInstalledVersion();
                var storedVersion = Preferences.Get("CurrentVersion", string.Empty);

                // The preference is written only while it is empty, so it keeps the first
                // installed version seen and this method never updates it afterwards.
                if (string.IsNullOrEmpty(storedVersion))
                    Preferences.Set("CurrentVersion", currentVersion);

                // A current version string that Version cannot parse, such as "abc", throws here
                // and lands in the outer catch, so no prompt appears.
                if (new Version(currentVersion) < latestVersion)
                {
                    var userResponse =
                    await Xamarin.Forms.Application.Current.MainPage.DisplayAlert(
                        AppResources.NewMdeVersion,
                        AppResources.NewMdeVersionQuestion,
                        AppResources.DialogYes,
                        AppResources.DialogNo);

                    if (userResponse)
                    {
                        // The busy popup covers only the path lookup. It is closed even if the
                        // lookup throws.
                        await Rg.Plugins.Popup.Services.PopupNavigation.Instance.PushAsync(new BusyPopupPage(), true);

                        string path;
                        try
                        {
                            path = await new VersionsService(Xamarin.Forms.Application.Current.MainPage.Navigation).GetLatestVersion(plattform, latestVersion.ToString());
                        }
                        finally
                        {
                            await Rg.Plugins.Popup.Services.PopupNavigation.Instance.PopAsync(true);
                        }

                        await _updateService.Update(path);
                    }
                }
            }
            catch
            {
            }
        }
    }
}
