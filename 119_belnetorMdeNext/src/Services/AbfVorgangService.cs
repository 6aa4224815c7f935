/*
 * Sends a GET for a paged vorgang search against the selected connection and returns the parsed
 * result; on any exception it shows the message in an info dialog and returns null.
 */
using belnetor.Mde.Next.Data;
using System;
using System.Net;
using System.Threading.Tasks;
using Xamarin.Forms;

namespace belnetor.Mde.Next.Services
{
    class AbfVorgangService : BaseDataProvider
    {
        public AbfVorgangService(INavigation navigation) : base(navigation)
        {

        }

        public async Task<SearchResult<VorgangItem>> SearchAsync(string bereich, int page = 0, int pagesize = 0, string search = null)
        {
            try
            {
                // With search left null, the encoded value is null and interpolates as empty, so
                // the query ends in "search=".
                var query = $"?bereich={WebUtility.UrlEncode(bereich)}&page={page}&pagesize={pagesize}&search={WebUtility.UrlEncode(search)}";
                string endPoint = SettingsService.Host + "/api/vorgang/search/" + SettingsService.SelectedConnection.Name + query;
                return await HttpRequestProvider.GetAsync<SearchResult<VorgangItem>>(endPoint, "", page > 1);				
            }
            catch (Exception ex)
            {
                await DialogService.ShowInfoAsync(ex.Message);
                return null;
            }
        }
    }
}
