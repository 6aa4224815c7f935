/*
 * Declares an abstract base that leaves every IAppManager member abstract, a static slot through
 * which callers reach one shared implementation, and a plain record holding an installed app's
 * name, package name and version values.
 */
using System.Collections.Generic;
using System.Threading.Tasks;

namespace belnetor.Mde.Next.AppManager
{
    public abstract class AppManager : IAppManager
    {
        /// <summary>
        /// The setter is public, so any caller may replace the shared instance; until one is
        /// assigned it reads as null.
        /// </summary>
        public static IAppManager Instance { get; set; }

        public abstract List<InstalledAppData> GetIntalledApps(string filter = null);
        public abstract string GetNativePath(string directory);
        public abstract bool Install(string filePath);
        public abstract Task<bool> InstallRemoteFile(string link, string directory, string fileName);
        public abstract Task<bool> InstallRemoteFile(string link, string path);
        public abstract void Uninstall(string packageName);
    }

    public class InstalledAppData
    {
        /// <summary>
        /// Stores the four arguments as given, with no checks.
        /// </summary>
        public InstalledAppData(string appName, string packageName, long versionCode, string versionName)
        {
            AppName = appName;
            PackageName = packageName;
            VersionCode = versionCode;
            VersionName = versionName;
        }

        public string AppName { get; set; }
        public string PackageName { get; set; }
        public long VersionCode { get; set; }
        public string VersionName { get; set; }
    }
}
