/*
 * Fetches the article analysis features for one article number and auspraegung id from the
 * selected connection's artikelanalysen endpoint; any exception is shown in an info dialog and the
 * method then returns null instead of a list.
 */
using belnetor.Mde.Next.Data;
using System;
using System.Collections.Generic;
using System.Net;
using System.Threading.Tasks;
using Xamarin.Forms;

namespace belnetor.Mde.Next.Services
{
    class ArtikelAnalysenMerkmaleService : BaseDataProvider
    {
        public ArtikelAnalysenMerkmaleService(INavigation navigation) : base(navigation)
        {

        }

        public async Task<IEnumerable<ArtikelAnalysenMerkmaleItem>> GetAsync(string artikelnummer, int auspraegungId)
        {
            try
            {
                // The article number is URL-encoded because it is placed in the query string; the
                // integer id needs no encoding.
                var qry = $"?artikelnummer={WebUtility.UrlEncode(artikelnummer)}&auspraegungId={auspraegungId}";
                string endPoint = SettingsService.Host + "/api/artikelanalysen/" + SettingsService.SelectedConnection.Name + qry;
                return await HttpRequestProvider.GetAsync<IEnumerable<ArtikelAnalysenMerkmaleItem>>(endPoint, "");
            }
            catch (Exception ex)
            {
                await DialogService.ShowInfoAsync(ex.Message);
                return null;
            }
        }
    }
}
