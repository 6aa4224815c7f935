/*
 * Queries reservations of the selected connection, either for a whole place or for one article
 * variant at a place, returning the provider's task uncaught.
 */
using belnetor.Mde.Next.Data.Item;
using System.Collections.Generic;
using System.Net;
using System.Threading.Tasks;
using Xamarin.Forms;

namespace belnetor.Mde.Next.Services
{
    public class ReservierungService : BaseDataProvider
    {
        public ReservierungService(INavigation navigation) : base(navigation) { }

        public Task<IEnumerable<ReservierungItem>> GetReservierungen(string artikel, int auspraegungId, int platzId)
        {
            // An empty or null article drops both article and auspraegungId from the query, so
            // platzId 7 gives just "?platzId=7".
            var qry = string.IsNullOrEmpty(artikel)
                ? $"?platzId={platzId}"
                : $"?artikel={WebUtility.UrlEncode(artikel)}&auspraegungId={auspraegungId}&platzId={platzId}";

            var endPoint = $"{SettingsService.Host}/api/Reservierungen/{SettingsService.SelectedConnection.Name}{qry}";

            return HttpRequestProvider.GetAsync<IEnumerable<ReservierungItem>>(endPoint);
        }
    }
}
