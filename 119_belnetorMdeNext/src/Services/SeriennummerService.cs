/*
 * Checks serial-number stock on the server: which serial numbers an article variant has in stock
 * at a place, whether one serial number is in stock, and its lock reason. Each method builds its
 * query for the selected connection and calls the request provider. On any exception it shows the
 * message in an info dialog and returns a fallback value instead of throwing.
 */
using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.DataProviders;
using belnetor.Mde.Next.Validators;
using System;
using System.Collections.Generic;
using System.Net;
using System.Threading.Tasks;
using Xamarin.Forms;

namespace belnetor.Mde.Next.Services
{
    public class SeriennummerService : BaseDataProvider
    {
        public SeriennummerService(INavigation navigation) : base(navigation) { }

        public async Task<IEnumerable<SeriennummerItem>> GetLagerbestand(string artikel, int auspraegungId, int platzId)
        {
            try
            {
                var qry = $"?artikel={WebUtility.UrlEncode(artikel)}&auspraegungId={auspraegungId}&platzId={platzId}";
                var endPoint = $"{SettingsService.Host}/api/Seriennummer/getbestand/{SettingsService.SelectedConnection.Name}{qry}";

                return await HttpRequestProvider.GetAsync<IEnumerable<SeriennummerItem>>(endPoint);
            }
            catch (Exception ex)
            {
                await DialogService.ShowInfoAsync(ex.Message);
                // Null means a failure that has already been shown, so callers must check for it
                // before using the list.
                return null;
            }
        }

        public async Task<bool> SeriennummerInBestand(string artikel, int auspraegungId, string seriennummer)
        {
            try
            {
                var qry = $"?artikel={WebUtility.UrlEncode(artikel)}&auspraegungId={auspraegungId}&seriennummer={seriennummer}";
                var endPoint = $"{SettingsService.Host}/api/Seriennummer/inbestand/{SettingsService.SelectedConnection.Name}{qry}";

                return await HttpRequestProvider.GetAsync<bool>(endPoint);
            }
            catch (Exception ex)
            {
                await DialogService.ShowInfoAsync(ex.Message);
                // False is also returned on error, so callers cannot tell a failed request from a
                // serial number that is not in stock.
                return false;
            }
        }

        public async Task<SperrgrundItem> GetSperrgrund(string artikel, int auspraegungId, string seriennummer)
        {
            try
            {
                var qry = $"?artikel={WebUtility.UrlEncode(artikel)}&auspraegungId={auspraegungId}&seriennummer={WebUtility.UrlEncode(seriennummer)}";
                var endPoint = $"{SettingsService.Host}/api/Seriennummer/sperrgrund/{SettingsService.SelectedConnection.Name}{qry}";

                return await HttpRequestProvider.GetAsync<SperrgrundItem>(endPoint);
            }
            catch (Exception ex)
            {
                await DialogService.ShowInfoAsync(ex.Message);
                // As with the other lookups, null means the error has already been shown to the
                // user.
                return null;
            }
        }
    }
}
