/*
 * Returns an article variant's analysis characteristics. When SettingsService.Online is set they
 * come from the server, otherwise from the local copy for the current Mandant.
 */
using System.Collections.Generic;
using System.Threading.Tasks;
using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.Services;
using Xamarin.Forms;

namespace belnetor.Mde.Next.DataProviders
{
    /// <summary>An article's analysis characteristics: online from the server, offline from the local copy.</summary>
    public class ArtikelAnalysenMerkmaleDataProvider : BaseDataProvider
    {
        private readonly ArtikelAnalysenMerkmaleService _service;

        public ArtikelAnalysenMerkmaleDataProvider(INavigation navigation) : base(navigation)
        {
            _service = new ArtikelAnalysenMerkmaleService(navigation);
        }

        public async Task<IEnumerable<ArtikelAnalysenMerkmaleItem>> GetAsync(string artikelnummer, int auspraegungId)
        {
            // A null answer from the server becomes an empty list, so online callers never receive
            // null.
            if (SettingsService.Online) return await _service.GetAsync(artikelnummer, auspraegungId) ?? new List<ArtikelAnalysenMerkmaleItem>();
            return ArtikelAnalysenMerkmaleData.Get(SettingsService.LocalConnection, null, SettingsService.Mandant, artikelnummer, auspraegungId);
        }
    }
}
