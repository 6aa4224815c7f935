/*
 * Reads a reported quantity as a decimal from the api/ppsrueckmeldungen/gemeldetemenge route of
 * the selected connection, keyed by two ids, an article, a variant id and a type.
 */
using System.Net;
using System.Threading.Tasks;
using Xamarin.Forms;

namespace belnetor.Mde.Next.Services
{
    class PpsRueckmeldungenService : BaseDataProvider
    {
        public PpsRueckmeldungenService(INavigation navigation) : base(navigation) { }

        /// <summary>
        /// artikelnummer is URL-encoded here. The type parameter is sent under the name "typ".
        /// </summary>
        public Task<decimal> GetGemeldeteMenge(int faBelId, int faBelPosId, string artikelnummer, int auspraegungId, short type)
        {
            var qry = $"?faBelId={faBelId}&faBelPosId={faBelPosId}&artikelnummer={WebUtility.UrlEncode(artikelnummer)}&auspraegungId={auspraegungId}&typ={type}";
            var endPoint = $"{SettingsService.Host}/api/ppsrueckmeldungen/gemeldetemenge/{SettingsService.SelectedConnection.Name}{qry}";
            // There is no catch here, so a failed request reaches the caller through the returned
            // task.
            return HttpRequestProvider.GetAsync<decimal>(endPoint);
        }
    }
}
