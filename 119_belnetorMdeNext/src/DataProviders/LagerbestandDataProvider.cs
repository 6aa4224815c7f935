/*
 * Reads stock figures for an article only through the online LagerbestandService. When
 * SettingsService.Online is false there is no local lookup, and fallback values are returned.
 * Errors are shown in an info dialog and turned into the same fallbacks.
 */
using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.Services;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Xamarin.Forms;

namespace belnetor.Mde.Next.DataProviders
{
    public class LagerbestandDataProvider : BaseDataProvider
    {
        private readonly LagerbestandService _lbService;

        #region CTOR

        /// <summary>
        /// Navigation may be omitted; in that case null is passed to both the base class and the
        /// service.
        /// </summary>
        public LagerbestandDataProvider(INavigation navigation = null) : base(navigation)
        {
            _lbService = new LagerbestandService(navigation);
        }

        #endregion

        public async Task<Dictionary<string, ArtikelBestandItem>> GetBestand(string arbeitsplatz, string artikel, int auspraegungId, int platzId = 0, short? mengeart = null, bool paletten = false)
        {
            try
            {
                if (SettingsService.Online) return await _lbService.GetBestand(arbeitsplatz, artikel, auspraegungId, platzId, mengeart, paletten);

                // GetBestand returns null both offline and after a failure, so callers must
                // null-check the dictionary.
                return null;
            }
            catch (Exception ex)
            {
                await DialogService.ShowInfoAsync(ex.Message);
                return null;
            }
        }

        public async Task<IEnumerable<ChargeBestandItem>> GetChargenBestand(string arbeitsplatz, string artikelnummer, int auspraegungId, int platzId, short? status = null)
        {
            try
            {
                if (SettingsService.Online) return await _lbService.GetChargenBestand(arbeitsplatz, artikelnummer, auspraegungId, platzId, status);

                // Chargen stock returns an empty sequence instead, both offline and after a
                // failure. Callers can enumerate it without a null check, but they cannot tell "no
                // stock" from "unavailable".
                return Enumerable.Empty<ChargeBestandItem>();
            }
            catch (Exception ex)
            {
                await DialogService.ShowInfoAsync(ex.Message);
                return Enumerable.Empty<ChargeBestandItem>();
            }
        }
    }
}
