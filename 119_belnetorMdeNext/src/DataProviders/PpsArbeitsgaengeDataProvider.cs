/*
 * Returns all PpsArbeitsgaengeItem entries from PpsArbeitsgaengeService when online, otherwise
 * from the local PpsArbeitsgaengeData for SettingsService.Mandant; exceptions are not caught and
 * reach the caller.
 */
using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.Services;
using System.Collections.Generic;
using System.Threading.Tasks;
using Xamarin.Forms;

namespace belnetor.Mde.Next.DataProviders
{
    class PpsArbeitsgaengeDataProvider : BaseDataProvider
    {
        private readonly PpsArbeitsgaengeService _service;

        public PpsArbeitsgaengeDataProvider(INavigation navigation) : base(navigation)
        {
            _service = new PpsArbeitsgaengeService(navigation);
        }

        public async Task<IEnumerable<PpsArbeitsgaengeItem>> GetAll()
        {
            if (SettingsService.Online)
                return await _service.GetAll();
            else
                return PpsArbeitsgaengeData.GetAll(SettingsService.LocalConnection, null, SettingsService.Mandant);
        }
    }
}
