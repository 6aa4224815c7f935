/*
 * Reads and saves MdeRueckmeldungBatchItem records through the server's /api/zeitrueckmeldungen
 * endpoints. Both calls put the selected connection's name into the URL path, so a connection must
 * be selected. GetStartedBatches lets errors reach its caller. SaveBatch instead shows the error
 * in an info dialog, so its caller cannot tell a failed save from a successful one.
 */
using System;
using System.Collections.Generic;
using System.Net;
using System.Threading.Tasks;
using belnetor.Mde.Next.Data;
using Xamarin.Forms;

namespace belnetor.Mde.Next.Services
{
    internal class ZeitRueckmeldungenService : BaseDataProvider
    {
        public ZeitRueckmeldungenService(INavigation navigation) : base(navigation)
        {
        }

        public Task<IEnumerable<MdeRueckmeldungBatchItem>> GetStartedBatches(string mitarbeiterNummer)
        {
            // URL encoding keeps characters such as spaces or '&' in the number from breaking the
            // query string. A null number is encoded as null and gives an empty parameter value.
            var param = $"?mitarbeiterNummer={WebUtility.UrlEncode(mitarbeiterNummer)}";
            var endPoint = $"{SettingsService.Host}/api/zeitrueckmeldungen/getstartedbatches/{SettingsService.SelectedConnection.Name}{param}";
            return HttpRequestProvider.GetAsync<IEnumerable<MdeRueckmeldungBatchItem>>(endPoint);
        }

        /// <summary>
        /// Errors are caught and shown, so the returned task always completes normally.
        /// </summary>
        public async Task SaveBatch(MdeRueckmeldungBatchItem batchItem)
        {
            try
            {
                var endPoint =
                    $"{SettingsService.Host}/api/zeitrueckmeldungen/savebatch/{SettingsService.SelectedConnection.Name}";
                await HttpRequestProvider.PostAsync(endPoint, batchItem);
            }
            catch (Exception e)
            {
                await DialogService.ShowInfoAsync(e.Message);
            }
        }
    }
}
