/*
 * Fetches all PPS work steps of the selected connection from the api/ppsarbeitsgaenge/get route
 * and returns the provider's task directly, so errors are not caught here.
 */
using belnetor.Mde.Next.Data;
using System.Collections.Generic;
using System.Threading.Tasks;
using Xamarin.Forms;

namespace belnetor.Mde.Next.Services
{
    class PpsArbeitsgaengeService : BaseDataProvider
    {
        public PpsArbeitsgaengeService(INavigation navigation) : base(navigation) { }

        public Task<IEnumerable<PpsArbeitsgaengeItem>> GetAll()
        {
            var endpoint = $"{SettingsService.Host}/api/ppsarbeitsgaenge/get/{SettingsService.SelectedConnection.Name}";
            return HttpRequestProvider.GetAsync<IEnumerable<PpsArbeitsgaengeItem>>(endpoint);
        }
    }
}
