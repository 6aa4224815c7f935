/*
 * Fetches the configured MDE colours from /api/mdefarben/get for the selected connection. The
 * class is internal, and its single method returns the request task directly with no try/catch, so
 * failures reach the caller.
 */
using System.Collections.Generic;
using belnetor.Mde.Next.Data;
using System.Threading.Tasks;

namespace belnetor.Mde.Next.Services
{
    class MdeFarbenService : BaseDataProvider
    {
        public MdeFarbenService(Xamarin.Forms.INavigation navigation) : base(navigation)
        {
        }

        public Task<IEnumerable<MdeFarbenItemGen>> Get()
        {            
            string endPoint = $"{SettingsService.Host}/api/mdefarben/get/{SettingsService.SelectedConnection.Name}";
            return HttpRequestProvider.GetAsync<IEnumerable<MdeFarbenItemGen>>(endPoint, "", false);
        }
    }
}
