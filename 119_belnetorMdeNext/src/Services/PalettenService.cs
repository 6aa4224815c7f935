/*
 * Reads pallet stock, position stock, the pallets of a shipping unit and a shipping unit's lock
 * reason from the api/paletten routes of the selected connection. The three stock queries share
 * the same article, variant and place parameters, and the first two differ only in their route.
 * Only GetSperrgrund catches failures: it shows them in an info dialog and returns null, while the
 * other methods let errors from the request provider reach the caller.
 */
using belnetor.Extensions.Data.FromSage;
using belnetor.Mde.Next.Data;
using System;
using System.Collections.Generic;
using System.Net;
using System.Threading.Tasks;
using Xamarin.Forms;

namespace belnetor.Mde.Next.Services
{
    public class PalettenService : BaseDataProvider
    {
        public PalettenService(INavigation navigation) : base(navigation) { }

        public Task<IEnumerable<PalettenBestandItem>> GetPalettenBestand(string artikelnummer, int auspraegungId, int platzId, ArtikelMengenart mengeart)
        {
            // The quantity type enum is sent as its short number, not as its name.
            var qry = $"?artikelnummer={WebUtility.UrlEncode(artikelnummer)}&auspraegungId={auspraegungId}&platzId={platzId}&mengeart={(short)mengeart}";
            var endpoint = $"{SettingsService.Host}/api/paletten/GetBestand/{SettingsService.SelectedConnection.Name}{qry}";
            // The provider's task is returned directly, so nothing here catches a failed request.
            return HttpRequestProvider.GetAsync<IEnumerable<PalettenBestandItem>>(endpoint);
        }

        public Task<IEnumerable<PalettenBestandItem>> GetPalettenBestandVater(string artikelnummer, int auspraegungId, int platzId, ArtikelMengenart mengeart)
        {
            var qry = $"?artikelnummer={WebUtility.UrlEncode(artikelnummer)}&auspraegungId={auspraegungId}&platzId={platzId}&mengeart={(short)mengeart}";
            var endpoint = $"{SettingsService.Host}/api/paletten/GetBestandVater/{SettingsService.SelectedConnection.Name}{qry}";
            return HttpRequestProvider.GetAsync<IEnumerable<PalettenBestandItem>>(endpoint);
        }

        public Task<IEnumerable<PalettenItem>> GetPositionenBestand(string artikelnummer, int auspraegungId, int platzId)
        {
            var qry = $"?artikelnummer={WebUtility.UrlEncode(artikelnummer)}&auspraegungId={auspraegungId}&platzId={platzId}";
            var endpoint = $"{SettingsService.Host}/api/paletten/GetPositionenBestand/{SettingsService.SelectedConnection.Name}{qry}";
            return HttpRequestProvider.GetAsync<IEnumerable<PalettenItem>>(endpoint);
        }

        public async Task<IEnumerable<PalettenItem>> Get(long versandeinheit, short? belegjahr = null)
        {
            // A null belegjahr interpolates as an empty string, so versandeinheit 42 with no year
            // gives "?versandeinheit=42&belegjahr=".
            var qry = $"?versandeinheit={versandeinheit}&belegjahr={belegjahr}";
            var endpoint = $"{SettingsService.Host}/api/paletten/Get/{SettingsService.SelectedConnection.Name}/{qry}";

            return await HttpRequestProvider.GetAsync<IEnumerable<PalettenItem>>(endpoint);
        }

        public async Task<SperrgrundItem> GetSperrgrund(long versandeinheit, short belegjahr)
        {
            try
            {
                var qry = $"?versandeinheit={versandeinheit}&belegjahr={belegjahr}";
                var endpoint = $"{SettingsService.Host}/api/paletten/sperrgrund/{SettingsService.SelectedConnection.Name}{qry}";

                return await HttpRequestProvider.GetAsync<SperrgrundItem>(endpoint);
            }
            catch (Exception ex)
            {
                await DialogService.ShowInfoAsync(ex.Message);
                // Null here stands for a failed request whose message has already been shown.
                return null;
            }
        }
    }
}
