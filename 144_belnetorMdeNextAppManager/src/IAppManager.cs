/*
 * Defines the contract for listing installed apps, resolving native paths, installing local or
 * downloaded files and uninstalling by package name; two overloads cover remote installs.
 */
using System.Collections.Generic;
using System.Threading.Tasks;

namespace belnetor.Mde.Next.AppManager
{
    public interface IAppManager
    {
        List<InstalledAppData> GetIntalledApps(string filter = null);
        string GetNativePath(string directory);

        Task<bool> InstallRemoteFile(string link, string directory, string fileName);

        Task<bool> InstallRemoteFile(string link, string path);

        bool Install(string filePath);

        void Uninstall(string packageName);
    }
}
