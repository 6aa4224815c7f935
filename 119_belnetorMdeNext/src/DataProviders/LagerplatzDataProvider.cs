/*
 * Looks up Lagerplaetze, either in general or within a Zaehlliste, from the online service or from
 * LagerplatzData, depending on SettingsService.Online. The public search methods run one search
 * first. A single hit is returned directly unless the call is manual; in every other case a
 * searchable selection list is pushed. The list's reload and filter callbacks repeat the same
 * search using the user's filter text. Unlike the other providers here, this one does not catch
 * exceptions, so they reach the caller.
 */
using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.Resources;
using belnetor.Mde.Next.Services;
using belnetor.Mde.Next.Tools;
using belnetor.Mde.Next.ViewModels;
using System;
using System.Linq;
using System.Threading.Tasks;
using Xamarin.Forms;

namespace belnetor.Mde.Next.DataProviders
{
    internal class LagerplatzDataProvider : BaseDataProvider
    {
        private readonly LagerplatzService _lpService;

        #region CTOR

        public LagerplatzDataProvider(INavigation navigation = null) : base(navigation)
        {
            _lpService = new LagerplatzService(navigation);
        }

        #endregion

        /// <summary>
        /// Page and pagesize are passed through unchanged, including 0, to the service or to
        /// SearchParameters.
        /// </summary>
        private async Task<SearchResult<LagerplaetzeItem>> SearchInternAsync(int page = 0, int pagesize = 0, string search = null)
        {
            if (SettingsService.Online) return await _lpService.SearchAsync(page, pagesize, search);

            return LagerplatzData.Search(SettingsService.LocalConnection, null, SettingsService.Mandant, new SearchParameters { Page = page, PageSize = pagesize, Search = search });
        }

        /// <summary>
        /// Stock for a single Lagerplatz is only available online; offline the result is null.
        /// </summary>
        public async Task<decimal?> GetLagerbestand(string arbeitsplatz, int platzId, string artikelnummer, int auspraegungId)
        {
            if (SettingsService.Online) return await _lpService.GetLagerbestand(arbeitsplatz, platzId, artikelnummer, auspraegungId);

            return null;
        }

        private async Task<SearchResult<LagerplaetzeItem>> SearchInventurInternAsync(int zaehllisteId, int page = 0, int pagesize = 0, string search = null)
        {
            if (SettingsService.Online) return await _lpService.SearchInventurAsync(zaehllisteId, page, pagesize, search);

            return LagerplatzData.SearchInventur(SettingsService.LocalConnection, null, SettingsService.Mandant, zaehllisteId, new SearchParameters { Page = page, PageSize = pagesize, Search = search });
        }

        public async Task<LagerplaetzeItem> SearchAsync(int page = 0, int pagesize = 0, string search = null, bool manuelCall = false)
        {
            var lps = await SearchInternAsync(page: page, pagesize: pagesize, search: search);

            // A null result ends the search without showing a list. An empty list still opens the
            // selection page, because its count is not 1.
            if (lps == null) return null;
            if (lps.Items == null) return null;

            // With manuelCall set, even a single hit goes to the list page.
            if (lps.Items.Count() == 1 && !manuelCall) return lps.Items.First();

            // If the "LagerPlatz" resource is not a DataTemplate, the as-cast leaves itemTemplate
            // null.
            var itemTemplate = Application.Current.Resources["LagerPlatz"] as DataTemplate;

            var viewModel = new SelectItemBaseViewModel<LagerplaetzeItem>(Navigation, itemTemplate)
            {
                Title = AppResources.CaptionSelectLagerplatz,
                SearchCaption = AppResources.CaptionLagerplatz
            };

            // A reload queries the source again with the current filter and reuses the original
            // page and pagesize.
            viewModel.GetExpression = async () =>
            {
                var res = await SearchInternAsync(page: page, pagesize: pagesize, search: viewModel.Filter);

                if (res?.Items == null) return null;

                return res.Items.ToList();
            };

            viewModel.FilterExpression = () =>
            {
                if (string.IsNullOrWhiteSpace(viewModel.Filter)) return viewModel.Data;
                // An item matches when its PlatzID text equals the lower-cased filter, or when its
                // Kurzbezeichnung contains the filter case-insensitively. For example, the filter
                // "A1" matches "Regal a12", while PlatzID can only match a numeric filter such as
                // "17".
                return viewModel.Data.Where(b => (b.PlatzID.ToString() == viewModel.Filter.ToLower() || b.Kurzbezeichnung.ToLower().Contains(viewModel.Filter.ToLower())));
            };

            // The original search text is placed in the filter, so the list page opens with the
            // same criteria.
            if (!string.IsNullOrEmpty(search)) viewModel.Filter = search;

            var lp = await Navigation.NavigateToListSearchable(viewModel, false);

            return lp;
        }

        public async Task<LagerplaetzeItem> SearchInventurAsync(int zaehllisteId, int page = 0, int pagesize = 0, string search = null, bool manuelCall = false)
        {
            // Same flow as SearchAsync, except that every query, including list reloads, is
            // limited to zaehllisteId.
            var lps = await SearchInventurInternAsync(zaehllisteId: zaehllisteId, page: page, pagesize: pagesize, search: search);

            if (lps == null) return null;
            if (lps.Items == null) return null;

            if (lps.Items.Count() == 1 && !manuelCall) return lps.Items.First();

            var itemTemplate = Application.Current.Resources["LagerPlatz"] as DataTemplate;

            var viewModel = new SelectItemBaseViewModel<LagerplaetzeItem>(Navigation, itemTemplate)
            {
                Title = AppResources.CaptionSelectLagerplatz,
                SearchCaption = AppResources.CaptionLagerplatz
            };

            viewModel.GetExpression = async () =>
            {
                var res = await SearchInventurInternAsync(zaehllisteId: zaehllisteId, page: page, pagesize: pagesize, search: viewModel.Filter);

                if (res?.Items == null) return null;

                return res.Items.ToList();
            };

            viewModel.FilterExpression = () =>
            {
                if (string.IsNullOrWhiteSpace(viewModel.Filter)) return viewModel.Data;
                return viewModel.Data.Where(b => (b.PlatzID.ToString() == viewModel.Filter.ToLower() || b.Kurzbezeichnung.ToLower().Contains(viewModel.Filter.ToLower())));
            };

            if (!string.IsNullOrEmpty(search)) viewModel.Filter = search;

            var lp = await Navigation.NavigateToListSearchable(viewModel, false);

            return lp;
        }

        /// <summary>
        /// Single lookup by PlatzID with the same online/offline switch. No dialog is shown on
        /// failure.
        /// </summary>
        public async Task<LagerplaetzeItem> Get(int platzId)
        {
            if (SettingsService.Online) return await _lpService.Get(platzId);

            return LagerplatzData.Get(SettingsService.LocalConnection, null, SettingsService.Mandant, platzId);
        }
    }
}
