/*
 * Queries stock levels from /api/lagerbestand for an article variant at a workstation, optionally
 * limited to a storage place. GetBestand switches between a plain and a pallet endpoint, and
 * GetChargenBestand returns stock per batch. Both pass false as the third argument to
 * HttpRequestProvider, show exceptions as info dialogs and return null on failure.
 */
using System;
using System.Collections.Generic;
using System.Net;
using System.Threading.Tasks;
using belnetor.Mde.Next.Data;

namespace belnetor.Mde.Next.Services
{
    public class LagerbestandService : BaseDataProvider
    {
        public LagerbestandService(Xamarin.Forms.INavigation navigation) : base(navigation)
        {
        }
        public async Task<Dictionary<string, ArtikelBestandItem>> GetBestand(string arbeitsplatz, string artikel, int auspraegungId, int platzId = 0, short? mengeart = null, bool paletten = false)
        {
            try
            {
                // The strings are URL-encoded and the integers are inserted raw. platzId is always
                // sent, even at its default of 0.
                string qry = $"?arbeitsplatz={WebUtility.UrlEncode(arbeitsplatz)}&artikel={WebUtility.UrlEncode(artikel)}&auspraegungId={auspraegungId}&platzId={platzId}";
                // mengeart is added only when it has a value, for example 3 gives "&mengeart=3".
                // Otherwise the parameter is left out entirely.
                if (mengeart.HasValue)
                    qry += $"&mengeart={mengeart}";

                // The paletten flag only changes the action segment, "getpaletten" or "get". The
                // query is the same for both.
                string method = paletten ? "getpaletten" : "get";
                string endPoint = $"{SettingsService.Host}/api/lagerbestand/{method}/{SettingsService.SelectedConnection.Name}{qry}";
                // The result is keyed by string; each value is the stock item for that key.
                return await HttpRequestProvider.GetAsync<Dictionary<string, ArtikelBestandItem>>(endPoint, "", false);
            }
            catch (Exception ex)
            {
                await DialogService.ShowInfoAsync(ex.Message);
                return null;
            }
        }


        public async Task<IEnumerable<ChargeBestandItem>> GetChargenBestand(string arbeitsplatz, string artikelnummer, int auspraegungId, int platzId, short? status)
        {
            try
            {
                // status is always appended. A null status interpolates to an empty string and
                // sends "&status=" with no value.
                string qry = $"?arbeitsplatz={WebUtility.UrlEncode(arbeitsplatz)}&artikel={WebUtility.UrlEncode(artikelnummer)}" +
                    $"&auspraegungId={auspraegungId}&platzId={platzId}&status={status}";

                string endPoint = $"{SettingsService.Host}/api/lagerbestand/chargenbestand/{SettingsService.SelectedConnection.Name}{qry}";
                return await HttpRequestProvider.GetAsync<IEnumerable<ChargeBestandItem>>(endPoint, "", false);
            }
            catch (Exception ex)
            {
                await DialogService.ShowInfoAsync(ex.Message);
                return null;
            }
        }
    }
}
