/*
 * Fetches the Belegarten article entries for a given Kennzeichen, from the service when online and
 * from the local database otherwise. On error it shows the message and returns null.
 */
using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.Services;
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using Xamarin.Forms;

namespace belnetor.Mde.Next.DataProviders
{
    internal class BelegartenArtikelDataProvider : BaseDataProvider
    {
        private readonly BelegartenArtikelService _belArtArtikelService = null;
        public BelegartenArtikelDataProvider(INavigation navigation)
        : base(navigation)
        {
            this._belArtArtikelService = new BelegartenArtikelService(this.Navigation);
        }
        /// <summary>
        /// A null result means the lookup failed and its message has already been shown; an empty
        /// sequence means no entries.
        /// </summary>
        public async Task<IEnumerable<MdeBelegartenArtikelItem>> Get(string kennzeichen)
        {
            try
            {
                if (SettingsService.Online) return await _belArtArtikelService.Get(kennzeichen);
                return MdeBelegartenArtikelData.Get(SettingsService.LocalConnection, null, SettingsService.Mandant, kennzeichen);
            }
            catch (Exception ex)
            {
                await DialogService.ShowInfoAsync(ex.Message);
                return null;
            }
        }
    }
}
