/*
 * Reads MDE workstations (Arbeitsplaetze) from /api/mdearbeitsplaetze. One overload returns all
 * workstations for the connection, and the other returns a single workstation looked up by its
 * name in the query. Both pass false as the third argument to HttpRequestProvider, show exceptions
 * as info dialogs and return null on failure.
 */
using System;
using System.Collections.Generic;
using System.Net;
using System.Threading.Tasks;
using belnetor.Mde.Next.Data;

namespace belnetor.Mde.Next.Services
{
    public class MdeArbeitsplaetzeService : BaseDataProvider
    {
        public MdeArbeitsplaetzeService(Xamarin.Forms.INavigation navigation) : base(navigation)
        {
        }

        public async Task<IEnumerable<MdeArbeitsplatzItem>> Get()
        {
            try
            {
                // The list request has no query; the connection name alone selects the data.
                string endPoint = $"{SettingsService.Host}/api/mdearbeitsplaetze/{SettingsService.SelectedConnection.Name}";
                return await HttpRequestProvider.GetAsync<IEnumerable<MdeArbeitsplatzItem>>(endPoint, "", false);
            }
            catch (Exception ex)
            {
                await DialogService.ShowInfoAsync(ex.Message);
                return null;
            }
        }

        public async Task<MdeArbeitsplatzItem> Get(string arbeitsplatz)
        {
            try
            {
                // The workstation name is URL-encoded, so spaces or special characters reach the
                // server intact.
                string qry = $"?arbeitsplatz={WebUtility.UrlEncode(arbeitsplatz)}";
                string endPoint = $"{SettingsService.Host}/api/mdearbeitsplaetze/getarbeitsplatz/{SettingsService.SelectedConnection.Name}{qry}";
                // The single lookup uses the "getarbeitsplatz" action segment, not the base route
                // used for the list.
                return await HttpRequestProvider.GetAsync<MdeArbeitsplatzItem>(endPoint, "", false);
            }
            catch (Exception ex)
            {
                await DialogService.ShowInfoAsync(ex.Message);
                return null;
            }
        }
    }
}
