/*
 * Looks up storage places (Lagerplaetze) through /api/lagerplatz: a paged general search, a paged
 * search limited to one count list, the stock of an article at a place, and a single place by ID.
 * Every method wraps its request in try/catch, shows the exception text as an info dialog and
 * returns null. Every request passes false as the third argument to HttpRequestProvider.
 */
using System;
using System.Net;
using System.Threading.Tasks;
using belnetor.Mde.Next.Data;

namespace belnetor.Mde.Next.Services
{
    public class LagerplatzService : BaseDataProvider
    {
        public LagerplatzService(Xamarin.Forms.INavigation navigation) : base(navigation)
        {
        }

        // page 0=none
        // pagesize 0=none
        public async Task<SearchResult<LagerplaetzeItem>> SearchAsync(int page = 0, int pagesize = 0, string search = null)
        {
            try
            {
                // search is URL-encoded, so characters such as & or # in it do not break the
                // query.
                string query = $"?page={page}&pagesize={pagesize}&search={WebUtility.UrlEncode(search)}";
                // The paging values and search are sent in the query, and zeros are sent as they
                // are.
                string endPoint = $"{SettingsService.Host}/api/lagerplatz/search/{SettingsService.SelectedConnection.Name}{query}";
                return await HttpRequestProvider.GetAsync<SearchResult<LagerplaetzeItem>>(endPoint, "", false);
            }
            catch (Exception ex)
            {
                await DialogService.ShowInfoAsync(ex.Message);
                return null;
            }
        }

        // page 0=none
        // pagesize 0=none
        public async Task<SearchResult<LagerplaetzeItem>> SearchInventurAsync(int zaehllisteId, int page = 0, int pagesize = 0, string search = null)
        {
            try
            {
                // Builds the same paging and search query as SearchAsync, with the search text
                // URL-encoded.
                string query = $"?page={page}&pagesize={pagesize}&search={WebUtility.UrlEncode(search)}";
                // The inventory variant puts zaehllisteId in the path after the connection name,
                // so results are scoped to that count list.
                string endPoint = $"{SettingsService.Host}/api/lagerplatz/search/inventur/{SettingsService.SelectedConnection.Name}/{zaehllisteId}{query}";
                return await HttpRequestProvider.GetAsync<SearchResult<LagerplaetzeItem>>(endPoint, "", false);
            }
            catch (Exception ex)
            {
                await DialogService.ShowInfoAsync(ex.Message);
                return null;
            }
        }

        /// <summary>
        /// The return type is nullable so that a failed request (null) can be told apart from a
        /// real stock of 0.
        /// </summary>
        public async Task<decimal?> GetLagerbestand(string arbeitsplatz, int platzId, string artikel, int auspraegungId)
        {
            try
            {
                // The two strings are encoded and the IDs are inserted raw, for example platzId 12
                // gives "&platzId=12".
                string query = $"?arbeitsplatz={WebUtility.UrlEncode(arbeitsplatz)}" +
                    $"&platzId={platzId}" +
                    $"&artikel={WebUtility.UrlEncode(artikel)}" +
                    $"&auspraegungId={auspraegungId}";

                string endPoint = $"{SettingsService.Host}/api/lagerplatz/getbestand/{SettingsService.SelectedConnection.Name}{query}";
                // The plain decimal from the server is implicitly widened to decimal? for the
                // return value.
                return await HttpRequestProvider.GetAsync<decimal>(endPoint, "", false);
            }
            catch (Exception ex)
            {
                await DialogService.ShowInfoAsync(ex.Message);
                return null;
            }
        }

        public async Task<LagerplaetzeItem> Get(int platzId)
        {
            try
            {
                string query = $"?platzId={platzId}";
                // A single place is fetched from the base lagerplatz route, with platzId as a
                // query parameter.
                string endPoint = $"{SettingsService.Host}/api/lagerplatz/{SettingsService.SelectedConnection.Name}{query}";
                return await HttpRequestProvider.GetAsync<LagerplaetzeItem>(endPoint, "", false);
            }
            catch (Exception ex)
            {
                await DialogService.ShowInfoAsync(ex.Message);
                return null;
            }
        }
    }
}
