/*
 * Wraps the artikel endpoints of the server API. Each data call builds a URL from the host, the
 * selected connection's name and URL-encoded query values. Most calls catch any exception, show
 * its message through the dialog service and return null, so callers test for null. The lookup
 * methods combine these calls with list pages: they load data into a ListViewWithFilterViewModel,
 * push a ListViewWithFilterPage and await the view model's ClosedTask for the item the user chose.
 * Title and Title2 from the base class caption the article list.
 */
using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.Resources;
using belnetor.Mde.Next.ViewModels;
using belnetor.Mde.Next.Views;
using belnetor.MdeNext.Data;
using MvvmHelpers.Commands;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Threading.Tasks;
using Xamarin.Forms;

namespace belnetor.Mde.Next.Services
{
    internal class ArtikelService : BaseDataProvider
    {
        public ArtikelService(INavigation navigation) : base(navigation)
        {
        }

        #region data calls

        /// <summary>
        /// page and pagesize are sent unchanged. Requests for pages after 1 pass silent as true,
        /// while pages 0 and 1 do not.
        /// </summary>
        public async Task<SearchResult<ArtikelItem>> SearchAsync(int page = 0, int pagesize = 0, string search = null)
        {
            try
            {
                var query = $"?page={page}&pagesize={pagesize}&search={WebUtility.UrlEncode(search)}";
                var endPoint = $"{SettingsService.Host}/api/artikel/search/{SettingsService.SelectedConnection.Name}{query}";
                var res = await HttpRequestProvider.GetAsync<SearchResult<ArtikelItem>>(endPoint, silent: page > 1);
                return res;
            }
            catch (Exception ex)
            {
                // Any failure ends here, including one thrown while building the URL. The message
                // is shown and null is returned, which LookupAsync treats as nothing found.
                await DialogService.ShowInfoAsync(ex.Message);
                return null;
            }
        }

        /// <summary>
        /// Returns the variant without asking when the article has exactly one. Otherwise it shows
        /// all variants on one page and waits for the pick. An article with no variants also opens
        /// the picker, with an empty list.
        /// </summary>
        async Task<ArtikelVariantenItem> LookupVarianteAsync(ArtikelItem artikel)
        {
            if (artikel == null)
                return null;

            if (artikel.Varianten.Count == 1)
                return artikel.Varianten[0];

            // PageSize equals the variant count, and GetDataFunction ignores its page arguments
            // and returns the in-memory list. The whole list is therefore one page and no request
            // is made.
            var vmv = new ListViewWithFilterViewModel<ArtikelVariantenItem>(Navigation)
            {
                Title = AppResources.CaptionSelectArtikelVariante,
                Title2 = artikel.Matchcode,
                PageSize = artikel.Varianten.Count,
                ItemTemplate = Application.Current.Resources["ArtikelVariantenSearch"] as DataTemplate,
                GetDataFunction = async (p, ps) =>
                {
                    return await Task.FromResult(new SearchResult<ArtikelVariantenItem>()
                    {
                        TotalItems = artikel.Varianten.Count,
                        Items = artikel.Varianten
                    });
                },
            };
            // Data is loaded before the page is pushed, so the page opens already filled. The
            // result is whatever object ClosedTask completes with, cast to the variant type.
            await vmv.GetDataCommand.ExecuteAsync();
            await Navigation.PushAsync(new ListViewWithFilterPage(vmv));
            return (ArtikelVariantenItem)await vmv.ClosedTask;
        }

        /// <summary>
        /// Uses the same picker pattern as LookupVarianteAsync for flattened split rows. varianten
        /// is enumerated once for PageSize and again each time data is requested.
        /// </summary>
        async Task<ArtikelVariantFlatItem> LookupSplitArtikel(IEnumerable<ArtikelVariantFlatItem> varianten, string lookupTitle2)
        {
            var vmv = new ListViewWithFilterViewModel<ArtikelVariantFlatItem>(Navigation)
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
                },
            };
            await vmv.GetDataCommand.ExecuteAsync();
            await Navigation.PushAsync(new ListViewWithFilterPage(vmv));
            return (ArtikelVariantFlatItem)await vmv.ClosedTask;
        }

        /// <summary>
        /// The lieferant value is sent as kto, together with the article number and the variant id.
        /// </summary>
        public async Task<ArtikelLieferantItem> GetArtikelLiferant(string lieferant, string artikel, int auspraegungId)
        {
            try
            {
                var qry = $"?kto={WebUtility.UrlEncode(lieferant)}&artikel={WebUtility.UrlEncode(artikel)}&auspraegungId={auspraegungId}";
                var endPoint = $"{SettingsService.Host}/api/artikel/artikellieferant/{SettingsService.SelectedConnection.Name}{qry}";
                var res = await HttpRequestProvider.GetAsync<ArtikelLieferantItem>(endPoint);
                return res;
            }
            catch (Exception ex)
            {
                await DialogService.ShowInfoAsync(ex.Message);
                return null;
            }
        }

        /// <summary>
        /// Uses the same query shape as GetArtikelLiferant against the artikelkunde endpoint. The
        /// first argument is again sent as kto.
        /// </summary>
        public async Task<ArtikelKundenItem> GetArtikelKunde(string lieferant, string artikel, int auspraegungId)
        {
            try
            {
                var qry = $"?kto={WebUtility.UrlEncode(lieferant)}&artikel={WebUtility.UrlEncode(artikel)}&auspraegungId={auspraegungId}";
                var endPoint = $"{SettingsService.Host}/api/artikel/artikelkunde/{SettingsService.SelectedConnection.Name}{qry}";
                var res = await HttpRequestProvider.GetAsync<ArtikelKundenItem>(endPoint);
                return res;
            }
            catch (Exception ex)
            {
                await DialogService.ShowInfoAsync(ex.Message);
                return null;
            }
        }

        /// <summary>
        /// Copies the EK conversion factor, decimal places and unit of the ArtikelLieferantItem
        /// into the article's VK fields. If the lookup fails or returns null, the article is left
        /// unchanged. art and artvar are dereferenced, so they must not be null.
        /// </summary>
        public async Task SyncArtikelWithLieferant(ArtikelItem art, ArtikelVariantenItem artvar, string lieferant)
        {
            var artLief = await GetArtikelLiferant(lieferant, art.Artikelnummer, artvar.AuspraegungID);
            if (artLief == null)
                return;
            art.UmrechnungsfaktorVK = artLief.UmrechnungsfaktorEK;
            art.DezimalstellenVK = artLief.DezimalstellenEK;
            art.Verkaufsmengeneinheit = artLief.Einkaufsmengeneinheit;
        }

        /// <summary>
        /// Splits a search such as "4711:12" into the article part and a numeric variant id, giving
        /// ("4711", 12). A doubled separator is collapsed first, so "4711::12" gives the same
        /// result. Blank input, input without a colon, or a non-numeric second part such as
        /// "4711:x" or "4711:" gives null. Parts after the second are ignored.
        /// </summary>
        Tuple<string, int> GetArtikelFromSearch(string input)
        {
            if (string.IsNullOrWhiteSpace(input))
                return null;

            if (input.Contains("::"))
                input = input.Replace("::", ":");


            if (!input.Contains(":"))
                return null;

            var parts = input.Split(':');
            var outArt = parts[0];
            if (!int.TryParse(parts[1], out int outAus))
                return null;

            return new Tuple<string, int>(outArt, outAus);
        }
        /// <summary>
        /// Resolves a search text to an article and one of its variants. With manuelCall false, a
        /// single hit is returned without showing the list. With manuelCall true, the list is
        /// always shown, even for one hit. Null means nothing was found, no article came back from
        /// the list, or an error was shown.
        /// </summary>
        public async Task<Tuple<ArtikelItem, ArtikelVariantenItem>> LookupAsync(int page = 0, int pagesize = 0, string search = null, bool manuelCall = false)
        {
            try
            {
                var artArgs = GetArtikelFromSearch(search);
                // For a search of the form number:id, only the number is sent to the server.
                if (artArgs != null)
                    search = artArgs.Item1;

                var res = await SearchAsync(page, pagesize, search);
                if (res == null)
                    return null;

                // not found
                if (res.Items == null)
                    return null;

                // not found
                if (!res.Items.Any())
                    return null;

                // if only one item is found we return it with its variant
                if (res.Items.Count() == 1 && !manuelCall)
                {
                    // With an explicit variant id, that variant must exist on the found article.
                    // If it does not, the exception is caught below, its message is shown and null
                    // is returned. The parsed id is used only on this path; the list path asks for
                    // the variant again.
                    if (artArgs != null)
                    {
                        var variant = res.Items.First().Varianten.Find(p => p.AuspraegungID == artArgs.Item2)
                            ?? throw new Exception("Unknown Auspraegung");
                        return new Tuple<ArtikelItem, ArtikelVariantenItem>(res.Items.First(), variant);
                    }

                    var variante = await LookupVarianteAsync(res.Items.First());
                    if (variante == null)
                        return null;

                    return new Tuple<ArtikelItem, ArtikelVariantenItem>(res.Items.First(), variante);
                }

                var dt = Application.Current.Resources["ArtikelSearch"] as DataTemplate;

                // The list starts with the searched text as its filter. It uses the caller's
                // Title, or the default caption when Title is blank.
                var vm = new ListViewWithFilterViewModel<ArtikelItem>(Navigation)
                {
                    Title = !string.IsNullOrWhiteSpace(Title) ? Title : AppResources.CaptionSelectArtikel,
                    Title2 = Title2,
                    PageSize = 100,
                    ItemTemplate = dt,
                    SearchCaption = AppResources.CaptionArtikel,
                    Filter = search
                };
                // Only page 1 with an unchanged filter reuses the first result, even if that
                // result was fetched with page 0. Any other page, or a changed filter, calls
                // SearchAsync with the list's own page size, and a null from a failed call is
                // passed straight to the list.
                vm.GetDataFunction = async (p, ps) =>
                {
                    // special case
                    if (p == 1 && vm.Filter == search)
                    {
                        // we already have the data available, no need to make another call
                        return new SearchResult<ArtikelItem>()
                        {
                            Items = res.Items,
                            TotalItems = res.Items.Count()
                        };
                    }

                    return await SearchAsync(p, ps, vm.Filter);
                };

                // Local filtering compares case-insensitively through ToUpper against the article
                // number. It checks the matchcode only when that is not blank, and vm.Filter is
                // read each time the filter runs.
                vm.FilterFunction = a => a.Artikelnummer.ToUpper().Contains(vm.Filter.ToUpper()) ||
                                      (!string.IsNullOrWhiteSpace(a.Matchcode) && a.Matchcode.ToUpper().Contains(vm.Filter.ToUpper()));
                vm.ItemSelectedCommand = new AsyncCommand(async () =>
                {
                    var variante = await LookupVarianteAsync(vm.SelectedObject);
                    // When the variant picker brings back nothing, the article list stays open and
                    // the article is left untouched.
                    if (variante == null)
                        return;

                    // The chosen article's variant list is cut down to the picked variant, so the
                    // Varianten[0] read after ClosedTask completes is that variant.
                    vm.SelectedObject.Varianten.Clear();
                    vm.SelectedObject.Varianten.Add(variante);
                    // The page is popped before the result is set, so the awaiting code resumes
                    // with the list already gone; a second tap is ignored.
                    if (vm._itemSubmitted) return;
                    vm._itemSubmitted = true;
                    await Navigation.PopAsync();
                    vm.SetResult(vm.SelectedObject);
                });
                await vm.GetDataCommand.ExecuteAsync();

                await Navigation.PushAsync(new ListViewWithFilterPage(vm));
                var artikel = (ArtikelItem)await vm.ClosedTask;
                if (artikel == null)
                    return null;

                return new Tuple<ArtikelItem, ArtikelVariantenItem>(artikel, artikel.Varianten[0]);
            }
            catch (Exception ex)
            {
                // This also catches the Unknown Auspraegung exception and any failure from the
                // pickers, so callers only ever see null.
                await DialogService.ShowInfoAsync(ex.Message);
                return null;
            }
        }

        /// <summary>
        /// Sends the article's USER_MdeMemo user field as the POST body, with the article number in
        /// the query. Without that field an empty string is posted; a field whose value is null
        /// posts null. Failures are only shown.
        /// </summary>
        public async Task UpdateMemo(ArtikelItem art)
        {
            try
            {
                var qry = $"?artikel={WebUtility.UrlEncode(art.Artikelnummer)}";
                var endPoint = $"{SettingsService.Host}/api/artikel/updateMemo/{SettingsService.SelectedConnection.Name}{qry}";
                var mdeMemo = string.Empty;
                if (art.UserDefinedFields.Contains("USER_MdeMemo"))
                    mdeMemo = art.UserDefinedFields["USER_MdeMemo"].Value?.ToString();

                await HttpRequestProvider.PostAsync(endPoint, mdeMemo);
            }
            catch (Exception ex)
            {
                await DialogService.ShowInfoAsync(ex.Message);
            }
        }

        /// <summary>
        /// Returns null on failure, which callers have to tell apart from an empty list.
        /// </summary>
        public async Task<IEnumerable<ArtikelPicturetem>> GetPictures(string artikelnummer, int auspraegungId)
        {
            try
            {
                var qry = $"?artikel={WebUtility.UrlEncode(artikelnummer)}&auspraegungId={auspraegungId}";
                var endPoint = $"{SettingsService.Host}/api/artikel/pictures/{SettingsService.SelectedConnection.Name}{qry}";
                var res = await HttpRequestProvider.GetAsync<IEnumerable<ArtikelPicturetem>>(endPoint);
                return res;
            }
            catch (Exception ex)
            {
                await DialogService.ShowInfoAsync(ex.Message);
                return null;
            }
        }

        /// <summary>
        /// LookupSplit calls this and treats a null result and an empty result alike.
        /// </summary>
        public async Task<IEnumerable<ArtikelItem>> GetSplitArtikeln(string artikelnummer, int auspraegungId)
        {
            try
            {
                var qry = $"?artikel={WebUtility.UrlEncode(artikelnummer)}&auspraegungId={auspraegungId}";
                var endPoint = $"{SettingsService.Host}/api/artikel/splitArtikel/{SettingsService.SelectedConnection.Name}{qry}";
                var res = await HttpRequestProvider.GetAsync<IEnumerable<ArtikelItem>>(endPoint);
                return res;
            }
            catch (Exception ex)
            {
                await DialogService.ShowInfoAsync(ex.Message);
                return null;
            }
        }

        /// <summary>
        /// Lets the user pick one variant from all split articles of an article. Each variant of
        /// each article becomes its own flat row, so two articles with 2 and 3 variants give 5
        /// rows. The chosen row is mapped back by article number and then by variant id.
        /// </summary>
        public async Task<Tuple<ArtikelItem, ArtikelVariantenItem>> LookupSplit(string artikelnummer, int auspraegungId, string lookupTitile2)
        {
            var split = await GetSplitArtikeln(artikelnummer, auspraegungId);
            // A failed call and an empty result both return here without opening a page.
            if (split == null || !split.Any())
                return null;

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

            var variantFlat = await LookupSplitArtikel(flat, lookupTitile2);
            if (variantFlat == null)
                return null;

            // The first article with the chosen number is taken. The variant in the tuple is null
            // if Find matches no variant.
            var artikel = split.FirstOrDefault(a => a.Artikelnummer == variantFlat.Artikelnummer);
            if (artikel == null)
                return null;

            var variant = artikel.Varianten.Find(a => a.AuspraegungID == variantFlat.AuspraegungId);
            return new Tuple<ArtikelItem, ArtikelVariantenItem>(artikel, variant);
        }

        /// <summary>
        /// The account, the article number and the article group are all sent as URL-encoded query
        /// values.
        /// </summary>
        public async Task<ArtikelKundenRestlaufzeitenItem> GetKundenRestlaufzeit(string kto, string artikelnummer, string artikelgruppe)
        {
            try
            {
                var qry = $"?kto={WebUtility.UrlEncode(kto)}&artikel={WebUtility.UrlEncode(artikelnummer)}&artikelgruppe={WebUtility.UrlEncode(artikelgruppe)}";
                var endPoint = $"{SettingsService.Host}/api/artikel/artikelrestlaufzeit/{SettingsService.SelectedConnection.Name}{qry}";
                var res = await HttpRequestProvider.GetAsync<ArtikelKundenRestlaufzeitenItem>(endPoint);
                return res;
            }
            catch (Exception ex)
            {
                await DialogService.ShowInfoAsync(ex.Message);
                return null;
            }
        }

        /// <summary>
        /// Uses the same pattern as the other calls: a shown message and null on failure.
        /// </summary>
        public async Task<IEnumerable<ArtikelLadungstraegerItem>> GetArtikelLadungstraeger(string artikelnummer, int auspraegungId)
        {
            try
            {
                var qry = $"?artikel={WebUtility.UrlEncode(artikelnummer)}&auspraegungId={auspraegungId}";
                var endPoint = $"{SettingsService.Host}/api/artikel/artikelLadungstraeger/{SettingsService.SelectedConnection.Name}{qry}";
                var res = await HttpRequestProvider.GetAsync<IEnumerable<ArtikelLadungstraegerItem>>(endPoint);
                return res;
            }
            catch (Exception ex)
            {
                await DialogService.ShowInfoAsync(ex.Message);
                return null;
            }
        }


        /// <summary>
        /// Unlike most calls here, this returns the provider's task without a try/catch, so errors
        /// reach the caller. silent is passed through unchanged.
        /// </summary>
        public Task<ArtikelItem> Get(string artikelnummer, bool silent = false)
        {
            var qry = $"?artikel={WebUtility.UrlEncode(artikelnummer)}";
            var endPoint = $"{SettingsService.Host}/api/artikel/{SettingsService.SelectedConnection.Name}{qry}";
            return HttpRequestProvider.GetAsync<ArtikelItem>(endPoint, silent: silent);
        }
        #endregion
    }
}
