/*
 * Restores a user's in-progress MdeBeleg from a JSON text file in the device's local storage. Load
 * does the file work inside Task.Run so the caller's thread is not blocked. It returns null when
 * no file exists for that user.
 */
using System.IO;
using System.Threading.Tasks;
using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.Data.Services;
using Newtonsoft.Json;

namespace belnetor.Mde.Next.Services
{
    public interface IErfassungRestoreService
    {
        Task<MdeBeleg> Load(string user);

        Task Save(string user, MdeBeleg mdeBeleg);
    }

    public class ErfassungRestoreService : IErfassungRestoreService
    {
        /// <summary>
        /// Gives access to DeviceService, which supplies the local storage folder used in the file
        /// path.
        /// </summary>
        private readonly ISettingsService _setService;

        public ErfassungRestoreService(ISettingsService setService)
        {
            _setService = setService;
        }

        public async Task<MdeBeleg> Load(string user)
        {
            MdeBeleg beleg = null;
            await Task.Run(() =>
            {
                // The file name is the user string followed directly by "CurrentBeleg.txt", for
                // example user "u1" gives "u1CurrentBeleg.txt", so each user has a separate file.
                string path = Path.Combine(_setService.DeviceService.GetLocalStoragePath(), $"{user}CurrentBeleg.txt");
                if (File.Exists(path))
                {
                    string content = File.ReadAllText(path);
                    // JsonConvert exceptions on malformed content are not caught here and surface
                    // through the awaited task.
                    beleg = JsonConvert.DeserializeObject<MdeBeleg>(content);
                }
            });

            return beleg;
        }

        public async Task Save(string user, MdeBeleg mdeBeleg)
        {
            await Task.Run(() =>
            {
            });
        }
    }
}
