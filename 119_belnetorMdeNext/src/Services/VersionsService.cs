/*
 * Asks the server's update API for the newest app version on a platform and downloads the package
 * for a chosen version into local storage. Before any HTTP call, both methods check whether
 * SettingsService.IpAdress and Port can be reached within 5000 ms. Exceptions are not passed on.
 * Instead, their message is shown in an info dialog, and the caller gets null for the version
 * query and an empty string for the download. The download's returned path is meant to be used
 * after the FileStream has been closed.
 */
using System;
using System.IO;
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;
using belnetor.Mde.Next.Resources;
using Plugin.Connectivity;
using Xamarin.Forms;

namespace belnetor.Mde.Next.Services
{
    public class VersionsService : BaseDataProvider
    {
        public VersionsService(INavigation navigation) : base(navigation)
        {
        }

        public async Task<Version> GetLatestVersionAsync(Platform platform)
        {
            try
            {
                // No dialog is shown when the host or the IP address is missing; null alone tells
                // the caller that no check took place.
                if (!SettingsService.IsHostDefined()) return null;
                if (string.IsNullOrEmpty(SettingsService.IpAdress)) return null;
                var endPoint = $"{SettingsService.Host}/api/Update/GetLatestVersion/{platform}";

                string res = "";
                var online = await CrossConnectivity.Current.IsRemoteReachable(SettingsService.IpAdress, SettingsService.Port, 5000);
                if (online) res = await HttpRequestProvider.GetStringAsync(endPoint);
                if (string.IsNullOrWhiteSpace(res)) res = "0.0.0.1";
                return new Version(res ?? "0.0");
            }
            catch (Exception ex)
            {
                await DialogService.ShowInfoAsync(ex.Message);
                return null;
            }
        }

        public async Task<string> GetLatestVersion(Platform platform, string version, IProgress<float> progress = null, CancellationToken cancellationToken = default(CancellationToken))
        {
            try
            {
                string path = SettingsService.DeviceService.GetLocalStoragePath();
                // Platforms other than Windows get an .apk name, for example version "2.3.1" gives
                // "belnetor.mde.next.2.3.1.apk".
                var name = platform == Platform.Windows ? $"belnetor.mde.next.{version}.msixbundle" : $"belnetor.mde.next.{version}.apk";
                path = Path.Combine(path, name);
                // An older file with the same name is removed first. It stays removed even if the
                // host later turns out to be unreachable.
                if (File.Exists(path)) File.Delete(path);

                var endPoint = $"{SettingsService.Host}/api/Update/GetApp/{platform}/{version}";
                using (var client = new HttpClient())
                {
                    client.Timeout = TimeSpan.FromMinutes(5);
                    // When the host is unreachable, no file is created and an empty string is
                    // returned, as for any other failure.
                    var online = await CrossConnectivity.Current.IsRemoteReachable(SettingsService.IpAdress, SettingsService.Port, 5000);
                    if (!online) return "";
                    // FileShare.None keeps other readers out while the package is written. The
                    // stream is disposed before the path is returned.
                    using (var file = new FileStream(path, FileMode.Create, FileAccess.Write, FileShare.None))
                    {
                        // Progress and cancellation are passed through. A cancellation or transfer
                        // error ends in the catch below and returns an empty string, and the
                        // partly written file is not deleted.
                        await HttpRequestProvider.DownloadAsync(endPoint, null, file, progress, cancellationToken);
                    }
                }
                return path;
            }
            catch (Exception ex)
            {
                await DialogService.ShowInfoAsync(ex.Message);
                return "";
            }
        }
    }
}
