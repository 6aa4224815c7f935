/*
 * Resolves articles and their variants from the remote service when SettingsService.Online is set,
 * and from the local database otherwise. It also drives the pick-list pages for choosing an
 * article, a variant or a split article. Every picker follows the same steps: build a
 * ListViewWithFilterViewModel, run its GetDataCommand once, push a ListViewWithFilterPage, then
 * await the view model's ClosedTask for the chosen item. Most fetch methods catch exceptions, show
 * the message through DialogService and return null, so callers must treat null as "not found or
 * failed". The SyncArtikelWith methods overwrite unit fields on the article instance they are
 * given.
 */
using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.Resources;
using belnetor.Mde.Next.Services;
using belnetor.Mde.Next.ViewModels;
using belnetor.Mde.Next.Views;
using belnetor.MdeNext.Data;
using MvvmHelpers.Commands;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Xamarin.Forms;

namespace belnetor.Mde.Next.DataProviders
{
    public class ArtikelDataProvider : BaseDataProvider
    {
        private readonly ArtikelService _service = null;
        public ArtikelDataProvider(INavigation navigation)
        : base(navigation)
        {
            this._service = new ArtikelService(navigation);
        }
        /// <summary>
        /// Unlike most methods here, this one has no try/catch, so errors reach the caller.
        /// Offline, it returns the first local match, or null when nothing matches.
        /// </summary>
        public async Task<ArtikelItem> Get(string artikel, bool silent = false)
        {
            if (SettingsService.Online) return await _service.Get(artikel, silent);
            return ArtikelData.Get(SettingsService.LocalConnection, null, SettingsService.Mandant, artikel).FirstOrDefault();
        }

        public async Task<IEnumerable<ArtikelPicturetem>> GetPictures(string artikelnummer, int auspraegungId)
        {
            // Offline, this returns an empty sequence rather than null, so callers can enumerate
            // the result without a null check.
            if (SettingsService.Online) return await new ArtikelService(this.Navigation).GetPictures(artikelnummer, auspraegungId);
            return Enumerable.Empty<ArtikelPicturetem>();
        }

        /// <summary>
        /// Page and page size are passed through unchanged; the defaults of 0 reach the service or
        /// the local query as they are. On failure the message is shown and null is returned, which
        /// LookupAsync treats as no result.
        /// </summary>
        public async Task<SearchResult<ArtikelItem>> SearchAsync(int page = 0, int pagesize = 0, string search = null)
        {
            try
            {
                if (SettingsService.Online) return await _service.SearchAsync(page, pagesize, search);
                return ArtikelData.Search(SettingsService.LocalConnection, null, SettingsService.Mandant, new SearchParameters() { Page = page, PageSize = pagesize, Search = search });
            }
            catch (Exception ex)
            {
                await DialogService.ShowInfoAsync(ex.Message);
                return null;
            }
        }

        /// <summary>
        /// An article with exactly one variant resolves without any UI. Any other count, including
        /// zero, opens a picker that shows all variants on one page, because PageSize equals the
        /// variant count.
        /// </summary>
        private async Task<ArtikelVariantenItem> LookupVarianteAsync(ArtikelItem artikel)
        {
            if (artikel == null) return null;
            if (artikel.Varianten.Count == 1) return artikel.Varianten[0];

            var vm = new ListViewWithFilterViewModel<ArtikelVariantenItem>(Navigation)
            {
                Title = AppResources.CaptionSelectArtikelVariante,
                Title2 = artikel.Matchcode,
                PageSize = artikel.Varianten.Count,
                ItemTemplate = Application.Current.Resources["ArtikelVariantenSearch"] as DataTemplate,
                GetDataFunction = async (p, ps) =>
                {
                    // The data function ignores its page arguments and always returns the
                    // article's full in-memory variant list, so no further query is made.
                    return await Task.FromResult(new SearchResult<ArtikelVariantenItem>()
                    {
                        TotalItems = artikel.Varianten.Count,
                        Items = artikel.Varianten
                    });
                }
            };
            await vm.GetDataCommand.ExecuteAsync();
            await Navigation.PushAsync(new ListViewWithFilterPage(vm));
            // The cast expects ClosedTask to deliver the selected ArtikelVariantenItem, or null if
            // the page closes without one.
            return (ArtikelVariantenItem)await vm.ClosedTask;
        }
        /// <summary>
        /// Works like LookupVarianteAsync but over flattened article/variant rows. Count()
        /// enumerates the given sequence each time it is called.
        /// </summary>
        private async Task<ArtikelVariantFlatItem> LookupSplitArtikel(IEnumerable<ArtikelVariantFlatItem> varianten, string lookupTitle2)
        {
            var vm = new ListViewWithFilterViewModel<ArtikelVariantFlatItem>(Navigation)
            {
                Title = AppResources.CaptionSplitArtikel,
                Title2 = lookupTitle2,
                PageSize = varianten.Count(),
                ItemTemplate = Application.Current.Resources["ArtikelMatchcodeVariantenSearch"] as DataTemplate,
                GetDataFunction = async (p, ps) =>
                {
                    return await Task.FromResult(new SearchResult<ArtikelVariantFlatItem>()
                    {
                        TotalItems = varianten.Count(),
                        Items = varianten
                    });
                }
            };
            await vm.GetDataCommand.ExecuteAsync();
            await Navigation.PushAsync(new ListViewWithFilterPage(vm));
            return (ArtikelVariantFlatItem)await vm.ClosedTask;
        }
        public async Task<ArtikelLieferantItem> GetArtikelLiferant(string lieferant, string artikel, int auspraegungId)
        {
            try
            {
                // Both branches look up the supplier-specific record by supplier, article and
                // variant id. Errors are shown and turned into null.
                if (SettingsService.Online) return await _service.GetArtikelLiferant(lieferant, artikel, auspraegungId);
                return ArtikelLieferantData.Get(SettingsService.LocalConnection, null, SettingsService.Mandant, lieferant, artikel, auspraegungId);
            }
            catch (Exception ex)
            {
                await DialogService.ShowInfoAsync(ex.Message);
                return null;
            }
        }
        public async Task<ArtikelKundenItem> GetArtikelKunde(string kunde, string artikel, int auspraegungId)
        {
            try
            {
                if (SettingsService.Online) return await _service.GetArtikelKunde(kunde, artikel, auspraegungId);
                return ArtikelKundenData.Get(SettingsService.LocalConnection, null, SettingsService.Mandant, kunde, artikel, auspraegungId);
            }
            catch (Exception ex)
            {
                await DialogService.ShowInfoAsync(ex.Message);
                return null;
            }
        }
        /// <summary>
        /// Copies the supplier's purchase (EK) conversion factor, decimals and unit into the
        /// article's sales (VK) fields, so quantities follow the supplier's unit. When no supplier
        /// record exists, the article is left unchanged.
        /// </summary>
        public async Task SyncArtikelWithLieferant(ArtikelItem art, ArtikelVariantenItem artvar, string lieferant)
        {
            var artLief = await GetArtikelLiferant(lieferant, art.Artikelnummer, artvar.AuspraegungID);
            if (artLief == null) return;
            art.UmrechnungsfaktorVK = artLief.UmrechnungsfaktorEK;
            art.DezimalstellenVK = artLief.DezimalstellenEK;
            art.Verkaufsmengeneinheit = artLief.Einkaufsmengeneinheit;
        }

        public async Task SyncArtikelWithKunde(ArtikelItem art, ArtikelVariantenItem artvar, string kunde)
        {
            var artKunde = await GetArtikelKunde(kunde, art.Artikelnummer, artvar.AuspraegungID);
            if (artKunde == null) return;
            art.UmrechnungsfaktorVK = artKunde.UmrechnungsfaktorVK;
            art.DezimalstellenVK = artKunde.DezimalstellenVK;
            art.Verkaufsmengeneinheit = artKunde.Verkaufsmengeneinheit;
            // The packaging factor is forced to 1 and the packaging unit set equal to the sales
            // unit, so one packaging unit equals one sales unit. Example: a customer unit of "KAR"
            // makes both Verkaufsmengeneinheit and VerpackungseinheitVK "KAR", with factor 1.
            art.UmrechnungsfaktorVPVK = 1;
            art.VerpackungseinheitVK = artKunde.Verkaufsmengeneinheit;// Einheiten werden synchronisiert.
        }

        /// <summary>
        /// Parses a search text of the form article:variantId. Example: "4711::3" becomes "4711:3",
        /// which splits into ("4711", 3). Extra parts are ignored, so "4711:3:9" also gives
        /// ("4711", 3). A result of null means a plain search.
        /// </summary>
        private Tuple<string, int> GetArtikelFromSearch(string input)
        {
            if (string.IsNullOrWhiteSpace(input)) return null;
            // A double colon is collapsed first so it works as the same separator as a single one.
            if (input.Contains("::")) input = input.Replace("::", ":");
            if (!input.Contains(":")) return null;
            var arr = input.Split(':');
            var search = arr[0];
            int aus;
            // A non-numeric or empty second part, as in "4711:" or "A:B", yields null, and the
            // whole text is then searched unchanged.
            if (!int.TryParse(arr[1], out aus)) return null;
            return new Tuple<string, int>(search, aus);
        }

        /// <summary>
        /// Returns the chosen article together with one variant. When exactly one active article
        /// matches and the call is not manual, it resolves without a list page. Otherwise it opens
        /// a filterable article list and then asks for the variant.
        /// </summary>
        public async Task<Tuple<ArtikelItem, ArtikelVariantenItem>> LookupAsync(int page = 0, int pagesize = 0, string search = null, bool activeDataOnly = true, bool manuelCall = false)
        {
            try
            {
                // When the search carries a variant id, only the article part is sent to the
                // search.
                var artArgs = GetArtikelFromSearch(search);
                if (artArgs != null) search = artArgs.Item1;
                var res = await this.SearchAsync(page, pagesize, search);
                if (res == null) return null;
                if (res.Items == null) return null;
                // Only items with Aktiv == -1 are kept when activeDataOnly is set; an empty result
                // after this filter returns null.
                if (activeDataOnly) res.Items = res.Items.Where(a => a.Aktiv == -1);
                if (!res.Items.Any()) return null;

                if (res.Items.Count() == 1 && !manuelCall)
                {
                    if (artArgs != null)
                    {
                        // With an explicit variant id, that variant must exist. Otherwise the
                        // exception below is caught further down, shown as a dialog, and null is
                        // returned.
                        var variant = res.Items.First()?.Varianten.Find(p => p.AuspraegungID == artArgs.Item2);
                        if (variant != null) return new Tuple<ArtikelItem, ArtikelVariantenItem>(res.Items.First(), variant);
                        throw new Exception("Unknown Auspraegung");
                    }
                    var variante = await LookupVarianteAsync(res.Items.First());
                    if (variante == null) return null;
                    return new Tuple<ArtikelItem, ArtikelVariantenItem>(res.Items.First(), variante);
                }

                var dt = Application.Current.Resources["ArtikelSearch"] as DataTemplate;
                var vm = new ListViewWithFilterViewModel<ArtikelItem>(Navigation)
                {
                    Title = !string.IsNullOrWhiteSpace(Title) ? Title : AppResources.CaptionSelectArtikel,
                    Title2 = Title2,
                    PageSize = 100,
                    ItemTemplate = dt,
                    SearchCaption = AppResources.CaptionArtikel,
                    Filter = search
                };
                vm.GetDataFunction = async (p, ps) =>
                {
                    // The first page, requested with an unchanged filter, reuses the result
                    // already fetched above, so opening the page does not query twice. Later
                    // pages, or a changed filter, call SearchAsync with the current filter.
                    if (p == 1 && vm.Filter == search)
                    {
                        return new SearchResult<ArtikelItem>()
                        {
                            Items = res.Items,
                            TotalItems = res.Items.Count()
                        };
                    }
                    return await SearchAsync(p, ps, vm.Filter);
                };
                // Filters on the article number or matchcode, ignoring case by upper-casing both
                // sides. Articles without a matchcode match on the number only.
                vm.FilterFunction = a => a.Artikelnummer.ToUpper().Contains(vm.Filter.ToUpper())
                    || (!string.IsNullOrWhiteSpace(a.Matchcode) && a.Matchcode.ToUpper().Contains(vm.Filter.ToUpper()));
                vm.ItemSelectedCommand = new AsyncCommand(async () =>
                {
                    var variante = await LookupVarianteAsync(vm.SelectedObject);
                    if (variante == null) return;
                    // The selected article's variant list is cut down to the chosen variant, so
                    // that Varianten[0] at the end of LookupAsync is that choice. This changes the
                    // article object itself.
                    vm.SelectedObject.Varianten.Clear();
                    vm.SelectedObject.Varianten.Add(variante);
                    // The list page is popped before the result is set so the caller resumes with
                    // the page already gone; a second tap is ignored.
                    if (vm._itemSubmitted) return;
                    vm._itemSubmitted = true;
                    await Navigation.PopAsync();
                    vm.SetResult(vm.SelectedObject);
                });
                await vm.GetDataCommand.ExecuteAsync();
                await Navigation.PushAsync(new ListViewWithFilterPage(vm));
                var artikel = (ArtikelItem)await vm.ClosedTask;
                if (artikel == null) return null;
                // Varianten[0] is the chosen variant only because the selection handler has
                // already reduced the list to a single entry.
                return new Tuple<ArtikelItem, ArtikelVariantenItem>(artikel, artikel.Varianten[0]);
            }
            catch (Exception ex)
            {
                await DialogService.ShowInfoAsync(ex.Message);
                return null;
            }


        }
        public async Task UpdateMemo(ArtikelItem art)
        {
            try
            {
                // Offline, the memo is not stored anywhere, and no error is reported.
                if (SettingsService.Online)
                {
                    await _service.UpdateMemo(art);
                }
            }
            catch (Exception ex)
            {
                await DialogService.ShowInfoAsync(ex.Message);
            }
        }

        /// <summary>
        /// Holt die gesplitteten untergeordneten Artikel um alle Varianten zu holen
        /// </summary>
        public async Task<IEnumerable<ArtikelItem>> GetSplitArtikeln(string artikelnummer, int auspraegungId)
        {
            try
            {
                // Online and offline both return the articles split off the given article and
                // variant. Errors are shown and null is returned, which LookupSplit treats as
                // empty.
                if (SettingsService.Online) return await _service.GetSplitArtikeln(artikelnummer, auspraegungId);
                return ArtikelData.GetSplitArtikeln(SettingsService.LocalConnection, null, SettingsService.Mandant, artikelnummer, auspraegungId);
            }
            catch (Exception ex)
            {
                await DialogService.ShowInfoAsync(ex.Message);
                return null;
            }
        }

        /// <summary>
        /// Holt die gesplitteten Artikel und öffnet einen Selektor.
        /// </summary>
        public async Task<Tuple<ArtikelItem, ArtikelVariantenItem>> LookupSplit(string artikelnummer, int auspraegungId, string lookupTitile2)
        {
            var split = await GetSplitArtikeln(artikelnummer, auspraegungId);
            if (split == null || !split.Any()) return null;
            // Flattens the articles into one row per article/variant pair, so that a single list
            // can offer every variant of every split article.
            var flat = new List<ArtikelVariantFlatItem>();
            foreach (var art in split)
            {
                foreach (var vari in art.Varianten)
                {
                    flat.Add(new ArtikelVariantFlatItem()
                    {
                        Artikelnummer = art.Artikelnummer,
                        AuspraegungId = vari.AuspraegungID,
                        AuspraegungText = vari.AuspraegungText,
                        Matchcode = art.Matchcode
                    });
                }
            }
            var variantFlat = await this.LookupSplitArtikel(flat, lookupTitile2);
            if (variantFlat == null) return null;
            // The chosen row is mapped back to its article by number; the first article with that
            // number wins.
            var artikel = split.FirstOrDefault(a => a.Artikelnummer == variantFlat.Artikelnummer);
            if (artikel == null) return null;
            // Find returns null if the variant id is no longer present, so the tuple's variant can
            // be null.
            var variant = artikel.Varianten.Find(a => a.AuspraegungID == variantFlat.AuspraegungId);
            return new Tuple<ArtikelItem, ArtikelVariantenItem>(artikel, variant);
        }

        public async Task<ArtikelKundenRestlaufzeitenItem> GetKundenRestlaufzeit(string kto, string artikelnummer, string artikelgruppe)
        {
            try
            {
                // Looks up the customer's remaining-shelf-life record from the account, article
                // number and article group. Errors are shown and null is returned.
                if (SettingsService.Online) return await _service.GetKundenRestlaufzeit(kto, artikelnummer, artikelgruppe);
                return ArtikelKundenRestlaufzeitData.Get(SettingsService.LocalConnection, null, SettingsService.Mandant, kto, artikelnummer, artikelgruppe);
            }
            catch (Exception ex)
            {
                await DialogService.ShowInfoAsync(ex.Message);
                return null;
            }
        }

        public async Task<IEnumerable<ArtikelLadungstraegerItem>> GetArtikelLadungstraeger(string artikelnummer, int auspraegungId)
        {
            try
            {
                // Same online/offline split as the other getters. A failure shows the message and
                // returns null, not an empty sequence.
                if (SettingsService.Online) return await _service.GetArtikelLadungstraeger(artikelnummer, auspraegungId);
                return ArtikelData.GetArtikelLadungstraeger(SettingsService.LocalConnection, null, SettingsService.Mandant, artikelnummer, auspraegungId);
            }
            catch (Exception ex)
            {
                await DialogService.ShowInfoAsync(ex.Message);
                return null;
            }
        }
    }
}
