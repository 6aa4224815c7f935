/*
 * Fetches the client (Mandant) record for the selected connection from /api/mandanten, optionally
 * filtered by a property number. Exceptions are shown as an info dialog and turn into a null
 * result.
 */
using System;
using System.Threading.Tasks;
using belnetor.Mde.Next.Data;

namespace belnetor.Mde.Next.Services
{
    public class MandantenService : BaseDataProvider
    {
        public MandantenService(Xamarin.Forms.INavigation navigation) : base(navigation)
        {
        }

        public async Task<MandantenItem> Get(int eigenschaft)
        {
            try
            {
                // Only positive values add a query, for example 5 gives "?eigenschaft=5". For 0 or
                // less, qry is null, which interpolates to nothing, so the bare route is called.
                string qry = eigenschaft > 0 ? $"?eigenschaft={eigenschaft}" : null;
                string endPoint = $"{SettingsService.Host}/api/mandanten/{SettingsService.SelectedConnection.Name}{qry}";
                return await HttpRequestProvider.GetAsync<MandantenItem>(endPoint, "", false);
            }
            catch (Exception ex)
            {
                await DialogService.ShowInfoAsync(ex.Message);
                return null;
            }
        }
    }
}
