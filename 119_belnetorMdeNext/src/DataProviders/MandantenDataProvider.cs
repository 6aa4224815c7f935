/*
 * Reads one MandantenItem for a given eigenschaft, from the online service or from MandantenData
 * depending on SettingsService.Online. On failure it shows an info dialog and returns null.
 */
using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.Resources;
using belnetor.Mde.Next.Services;
using System;
using System.Threading.Tasks;
using Xamarin.Forms;

namespace belnetor.Mde.Next.DataProviders
{
    internal class MandantenDataProvider : BaseDataProvider
    {
        private readonly MandantenService _mandantenService;

        #region CTOR

        public MandantenDataProvider(INavigation navigation) : base(navigation)
        {
            _mandantenService = new MandantenService(Navigation);
        }

        #endregion

        public async Task<MandantenItem> Get(int eigenschaft)
        {
            try
            {
                if (SettingsService.Online) return await _mandantenService.Get(eigenschaft);

                // The offline path passes SettingsService.Mandant, so local results are limited to
                // the configured Mandant.
                return MandantenData.Get(SettingsService.LocalConnection, null, SettingsService.Mandant, eigenschaft);
            }
            catch (Exception ex)
            {
                await DialogService.ShowInfoAsync(ex.Message);
                return null;
            }
        }
    }
}
