/*
 * Implements IUpdateService for a packaged UWP app. It installs a new version by handing a bundle
 * file to the system's default file handler through Launcher. The file is either downloaded first
 * or already at a given path. It also reports the installed package version.
 */
using belnetor.Mde.Next.Services;
using System;
using System.IO;
using System.Net.Http;
using System.Threading.Tasks;
using Windows.ApplicationModel;
using Windows.Storage;
using Windows.System;

namespace belnetor.Mde.Next.UWP.Services
{
    public class UpdateService : IUpdateService
    {
        public async Task DownloadNewVersion(string appFileUrl)
        {
            var localFolder = ApplicationData.Current.LocalFolder;
            // ReplaceExisting overwrites any bundle left by an earlier download. The file is
            // created before the request, so a failed request leaves it empty.
            var filePackage = await localFolder.CreateFileAsync("update.msixbundle", CreationCollisionOption.ReplaceExisting);

            using (var httpClient = new HttpClient())
            {
                var httpResponse = await httpClient.GetAsync(appFileUrl);

                // A non-success HTTP status throws here, before anything is written or launched.
                httpResponse.EnsureSuccessStatusCode();

                using (var responseStream = await httpResponse.Content.ReadAsStreamAsync())
                using (var updateFileStream = await filePackage.OpenStreamForWriteAsync())
                {
                    await responseStream.CopyToAsync(updateFileStream);
                }
            }

            // LaunchFileAsync returns false when no handler opened the file, and that is turned
            // into an exception.
            var status = await Launcher.LaunchFileAsync(filePackage);

            if (!status)
            {
                throw new Exception("Failed to open the appxbundle file for installation.");
            }
        }

        public async Task Update(string path)
        {
            // The path is split into folder and file name, so the folder must be reachable through
            // StorageFolder for the lookup to succeed.
            var folder = await StorageFolder.GetFolderFromPathAsync(Path.GetDirectoryName(path));
            var file = await folder.GetFileAsync(Path.GetFileName(path));

            var status = await Launcher.LaunchFileAsync(file);

            if (!status)
            {
                throw new Exception("Failed to open the appxbundle file for installation.");
            }
        }

        public string GetCurrentlyInstalledVersion()
        {
            var version = Package.Current.Id.Version;
            return $"{version.Major}.{version.Minor}.{version.Build}.{version.Revision}";
        }
    }
}
