/*
 * Saves MDEGeraeteItem records through MdeGeraeteService when online or into MdeGeraeteData
 * locally, and adds two operations that only work online. Exceptions are not caught here.
 */
using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.Services;
using System.Collections.Generic;
using System.Threading.Tasks;
using Xamarin.Forms;
namespace belnetor.Mde.Next.DataProviders
{
    public class MdeGeraeteDataProvider : BaseDataProvider
    {
        private readonly MdeGeraeteService _service;

        public MdeGeraeteDataProvider(INavigation navigation) : base(navigation)
        {
            _service = new MdeGeraeteService(navigation);
        }

        public async Task Save(MDEGeraeteItem item)
        {
            if (SettingsService.Online)
                await _service.Save(item);
            else
                MdeGeraeteData.Save(SettingsService.LocalConnection, null, item);
        }

        /// <summary>
        /// Offline this returns without doing anything, so usage details are only tracked on the
        /// server.
        /// </summary>
        public async Task RefreshUsageDetails(string machineId, string appName, string mdeUser, string mdeBelegart)
        {
            if (!SettingsService.Online) return;
            await _service.RefreshUsageDetails(machineId, appName, mdeUser, mdeBelegart);
        }

        public async Task<IEnumerable<MDEGeraeteItem>> GetUsedMdeDevices(string mdeUser, string mdeBelegart)
        {
            // Offline the result is null rather than an empty sequence, so callers must check for
            // null before enumerating; online passes false as the last argument.
            if (!SettingsService.Online) return null;

            return await _service.GetUsedMdeDevices(mdeUser, mdeBelegart, false);
        }

    }
}
