/*
 * Answers two storage-place queries for a Zaehlliste by sending each call either to the online
 * IVBelegeService or to IVBelegeData on the local connection for the current Mandant. The choice
 * is made from SettingsService.Online at the time of each call. A failure on either path is shown
 * in an error dialog and turned into a fallback result instead of being thrown.
 */
using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.Resources;
using belnetor.Mde.Next.Services;
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using Xamarin.Forms;

namespace belnetor.Mde.Next.DataProviders
{
    public class IVBelegeDataProvider : BaseDataProvider
    {
        /// <summary>
        /// Built once from the same navigation and used only while online.
        /// </summary>
        private readonly IVBelegeService _ivBelegeService;

        #region CTOR

        public IVBelegeDataProvider(INavigation navigation) : base(navigation)
        {
            _ivBelegeService = new IVBelegeService(navigation);
        }

        #endregion

        public async Task<bool> LagerplatzDefined(int zaehllisteId, int platzId)
        {
            try
            {
                // Online is read on every call, so the same provider switches source if the
                // setting changes between calls.
                if (SettingsService.Online) return await _ivBelegeService.LagerplatzDefined(zaehllisteId, platzId);

                return IVBelegeData.LagerplatzDefined(SettingsService.LocalConnection, null, SettingsService.Mandant, zaehllisteId, platzId);
            }
            catch (Exception ex)
            {
                await DialogService.ShowErrorAsync(ex.Message);
                // A failure reads as "not defined". Callers cannot tell an error from a negative
                // answer, and the dialog is the only sign of the error.
                return false;
            }
        }

        public async Task<IEnumerable<MdeBelegPosition>> GetLagerplatzPositionen(int zaehllisteId, int platzId)
        {
            try
            {
                if (SettingsService.Online) return await _ivBelegeService.GetLagerplatzPositionen(zaehllisteId, platzId);

                return IVBelegeData.GetIVPlatzPositionen(SettingsService.LocalConnection, null, SettingsService.Mandant, zaehllisteId, platzId);
            }
            catch (Exception ex)
            {
                await DialogService.ShowErrorAsync(ex.Message);
                // Returns null, not an empty sequence, after a failure, so callers must
                // null-check.
                return null;
            }
        }
    }
}
