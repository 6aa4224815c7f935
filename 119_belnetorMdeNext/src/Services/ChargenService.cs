/*
 * Asks the server for the stock of a lot (Charge) on a storage place and for a lot's block reason.
 * Both are GET requests whose parameters go in a query string after the selected connection's
 * name. Failures show an info popup and yield the default value instead of an exception.
 */
using System;
using System.Net;
using System.Threading.Tasks;
using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.Data.Services;

namespace belnetor.Mde.Next.Services
{
    public class ChargenService : BaseDataProvider
    {
        
        public ChargenService(Xamarin.Forms.INavigation navigation = null) : base(navigation)
        {

        }

        public async Task<ChargeBestandItem> Get(int platzId, string artikel, int auspraegungId, string charge)
        {
            try
            {
                // A blank or whitespace lot number returns default without sending any request.
                if (string.IsNullOrWhiteSpace(charge)) return default(ChargeBestandItem);
                // Article and lot are URL-encoded so characters such as spaces or '&' stay inside
                // their own parameter; the numeric ids are inserted as they are.
                var qry = $"?platzId={platzId}&artikelnummer={WebUtility.UrlEncode(artikel)}&auspraegungId={auspraegungId}&chargenummer={WebUtility.UrlEncode(charge)}";
                var endpoint = this.SettingsService.Host + "/api/chargen/chargenbestand/" + this.SettingsService.SelectedConnection.Name + qry;
                return await this.HttpRequestProvider.GetAsync<ChargeBestandItem>(endpoint, string.Empty, false);
            }
            catch (Exception exc)
            {
                await DialogService.ShowInfoAsync(exc.Message);
            }
            return default(ChargeBestandItem);
        }

        public async Task<SperrgrundItem> GetSperrgrund(string artikel, int auspraegungId, string charge)
        {
            try
            {
                // Unlike Get, a blank lot is still sent here, and the lot parameter is named
                // charge rather than chargenummer.
                var qry = $"?artikelnummer={WebUtility.UrlEncode(artikel)}&auspraegungId={auspraegungId}&charge={WebUtility.UrlEncode(charge)}";
                var endpoint = this.SettingsService.Host + "/api/chargen/sperrgrund/" + this.SettingsService.SelectedConnection.Name + qry;
                return await this.HttpRequestProvider.GetAsync<SperrgrundItem>(endpoint, string.Empty, false);
            }
            catch (Exception exc)
            {
                await DialogService.ShowInfoAsync(exc.Message);
            }
            return default(SperrgrundItem);
        }
    }
}
