/*
 * Finds transactions (Vorgänge) of one area and lets the caller take one of them. SearchAsync asks
 * the server only while SettingsService.Online is set; offline it gives an empty result.
 * LookupAsync runs that search and returns null when there are no hits. It returns a single hit at
 * once, or else fills a filtered list page and waits for that page's ClosedTask to deliver the
 * choice. Any exception is shown as an info popup and also turns into null.
 */
using System;
using System.Linq;
using System.Threading.Tasks;
using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.Resources;
using belnetor.Mde.Next.Services;
using belnetor.Mde.Next.ViewModels;
using belnetor.Mde.Next.Views;
using MvvmHelpers.Commands;
using Xamarin.Forms;

namespace belnetor.Mde.Next.DataProviders
{
    /// <summary>
    /// Transactions (Vorgänge) of a dispatch/receipt area to pick from, online through
    /// AbfVorgangService (GET /api/vorgang/search); shown with the App template "AbfVorgangSearch".
    /// </summary>
    public class AbfVorgangDataProvider : BaseDataProvider
    {
        private readonly AbfVorgangService _service;

        public AbfVorgangDataProvider(INavigation navigation) : base(navigation)
        {
            _service = new AbfVorgangService(navigation);
        }

        public async Task<SearchResult<VorgangItem>> SearchAsync(string bereich, int page = 0, int pagesize = 0, string search = null)
        {
            // Offline gives an empty Items sequence rather than null, so LookupAsync returns null
            // without sending a request.
            if (!SettingsService.Online) return new SearchResult<VorgangItem> { Items = Enumerable.Empty<VorgangItem>() };
            return await _service.SearchAsync(bereich, page, pagesize, search);
        }

        /// <summary>One hit is taken at once (unless manuelCall); else the user picks from the list.</summary>
        public async Task<VorgangItem> LookupAsync(string bereich, int page = 0, int pagesize = 0, string search = null, bool manuelCall = false, string searchCaption = null)
        {
            try
            {
                var res = await SearchAsync(bereich, page, pagesize, search);
                // A null result and an empty hit list both give null, so callers cannot tell
                // "offline" from "nothing found".
                if (res?.Items == null || !res.Items.Any()) return null;
                // manuelCall forces the list even for one hit.
                if (res.Items.Count() == 1 && !manuelCall) return res.Items.First();

                var vm = new ListViewWithFilterViewModel<VorgangItem>(Navigation)
                {
                    Title = !string.IsNullOrWhiteSpace(Title) ? Title : AppResources.CaptionBeleg,
                    Title2 = Title2,
                    PageSize = 100,
                    ItemTemplate = Application.Current.Resources["AbfVorgangSearch"] as DataTemplate,
                    SearchCaption = searchCaption,
                    Filter = search
                };
                // Page 1 with the unchanged filter reuses the hits already loaded instead of
                // querying again. Any other page, or an edited filter, queries the server. For
                // example, the filter is unchanged and p is 2, so the call is SearchAsync(bereich,
                // 2, ps, search).
                vm.GetDataFunction = async (p, ps) =>
                    p == 1 && vm.Filter == search
                        ? new SearchResult<VorgangItem> { Items = res.Items, TotalItems = res.Items.Count() }
                        : await SearchAsync(bereich, p, ps, vm.Filter);
                // Matchcode and KtoMatchcode are compared case-insensitively through ToUpper. A
                // null filter becomes "", which every item contains, so nothing is filtered out.
                vm.FilterFunction = a => (a.Matchcode ?? "").ToUpper().Contains((vm.Filter ?? "").ToUpper())
                    || (a.KtoMatchcode ?? "").ToUpper().Contains((vm.Filter ?? "").ToUpper())
                    || a.VorID.ToString().Contains(vm.Filter ?? "");
                // Data is loaded before the page is pushed, so the list is already filled when it
                // appears.
                await vm.GetDataCommand.ExecuteAsync();
                await Navigation.PushAsync(new ListViewWithFilterPage(vm));
                return (VorgangItem)await vm.ClosedTask;
            }
            catch (Exception ex)
            {
                // Errors from the search, the page or the cast all end here and give the same null
                // as "no hit".
                await DialogService.ShowInfoAsync(ex.Message);
                return null;
            }
        }
    }
}
