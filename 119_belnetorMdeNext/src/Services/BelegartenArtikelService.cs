/*
 * Fetches the MdeBelegartenArtikelItem list for a kennzeichen from the belegartenartikel endpoint
 * of the selected connection. It sends the kennzeichen as a URL-encoded query value.
 */
using System;
using System.Collections.Generic;
using System.Net;
using System.Threading.Tasks;
using belnetor.Extensions.Http;
using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.Data.Services;
using Xamarin.Forms;

namespace belnetor.Mde.Next.Services
{
    public class BelegartenArtikelService : BaseDataProvider
    {
        public BelegartenArtikelService(INavigation navigation) : base(navigation)
        {
        }

        /// <summary>
        /// Any failure is shown through the dialog service and returns null instead of throwing, as
        /// most ArtikelService calls do. Callers therefore need to test for null before using the
        /// list.
        /// </summary>
        public async Task<IEnumerable<MdeBelegartenArtikelItem>> Get(string kennzeichen)
        {
            try
            {
                var qry = $"?kennzeichen={WebUtility.UrlEncode(kennzeichen)}";
                var endPoint = $"{SettingsService.Host}/api/belegartenartikel/{SettingsService.SelectedConnection.Name}{qry}";
                var res = await HttpRequestProvider.GetAsync<IEnumerable<MdeBelegartenArtikelItem>>(endPoint);
                return res;
            }
            catch (Exception ex)
            {
                await DialogService.ShowInfoAsync(ex.Message);
                return null;
            }
        }
    }
}
