/*
 * Fetches the stock of one batch (Charge) for a storage place, article and variant, online or from
 * local data. On error it shows the message and returns null.
 */
using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.Services;
using System;
using System.Linq;
using System.Threading.Tasks;

namespace belnetor.Mde.Next.DataProviders
{
    public class ChargenDataProvider : BaseDataProvider
    {
        readonly ChargenService _service;
        public ChargenDataProvider(Xamarin.Forms.INavigation navigation)
        : base(navigation)
        {
            this._service = new ChargenService(navigation);
        }
        public async Task<ChargeBestandItem> Get(int platzId, string artikelnummer, int auspraegungId, string charge)
        {
            try
            {
                if(SettingsService.Online)return await _service.Get(platzId, artikelnummer, auspraegungId, charge);
                // Offline, this takes the first local stock row, or null when the batch has no
                // stock at that place.
                return ChargeBestandData.GetChargeBestand(SettingsService.LocalConnection, null, SettingsService.Mandant, platzId, artikelnummer, auspraegungId, charge).FirstOrDefault();
            }
            catch (Exception ex)
            {
                await DialogService.ShowInfoAsync(ex.Message);
                return null;
            }

        }
    }
}
