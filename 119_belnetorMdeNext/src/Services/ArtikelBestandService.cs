/*
 * Builds request URLs from the configured host, the selected connection's name and the call's
 * arguments, then returns the HTTP provider's task directly. Neither method catches exceptions, so
 * a failed request reaches the caller and no dialog is shown.
 */
using System.Collections.Generic;
using System.Net;
using System.Threading.Tasks;
using belnetor.Extensions.Http;
using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.Data.Services;
using belnetor.Extensions.Data.FromSage;
using Xamarin.Forms;

namespace belnetor.Mde.Next.Services
{
    public class ArtikelBestandService : BaseDataProvider
    {
        public ArtikelBestandService(INavigation navigation) : base(navigation)
        {
        }

        /// <summary>
        /// platzId and the quantity kind go into the path, with the kind as its numeric short
        /// value. For example, platzId 7 and a kind whose value is 2 give a URL ending in /7/2.
        /// </summary>
        public Task<IEnumerable<ArtikelBestandItem>> LagerplatzBestand(int platzId, ArtikelMengenart mengeart)
        {
            var endPoint = $"{SettingsService.Host}/api/artikel/LagerplatzBestand/{SettingsService.SelectedConnection.Name}/{platzId}/{(short)mengeart}";
            return HttpRequestProvider.GetAsync<IEnumerable<ArtikelBestandItem>>(endPoint);
        }

        /// <summary>
        /// Unlike LagerplatzBestand, every argument goes into the query string, and mengeart may be
        /// left out by the caller.
        /// </summary>
        public Task<MengePosition> ArtikelLagerplatzBestand(string arbeitsplatz, int platzId,
                                                            string artikelnummer, int auspraegungId,
                                                            ArtikelMengenart? mengeart = null)
        {
            // Text arguments are URL-encoded; numeric ones are inserted as they are, and a null
            // quantity kind leaves mengeart empty; a set one is sent as its numeric short value.
            var qry = $"?arbeitsplatz={WebUtility.UrlEncode(arbeitsplatz)}&platzId={platzId}&artikel={WebUtility.UrlEncode(artikelnummer)}&auspraegungId={auspraegungId}&mengeart={(short?)mengeart}";
            var endPoint = $"{SettingsService.Host}/api/artikel/ArtikelLagerplatzBestand/{SettingsService.SelectedConnection.Name}{qry}";
            return HttpRequestProvider.GetAsync<MengePosition>(endPoint);
        }
    }
}
