/*
 * Pallets are looked up by Versandeinheit and Belegjahr, or by article, variant and storage place,
 * and the user chooses on a list page when more than one matches. GetPalette selects the online
 * service or local PaletteData. Get wraps it and returns null when DatabaseState.HasRvb is false
 * or nothing is found. GetPaletteToLagerplatz reads stock entries from PalettenService, lets the
 * user pick one and loads its pallet through Get. For a non-simple pallet it cuts Positionen down
 * to the matching position. GetPalettenPositionenToLagerplatz offers a multi-select page instead.
 */
using belnetor.Extensions.Data.FromSage;
using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.Resources;
using belnetor.Mde.Next.Services;
using belnetor.Mde.Next.Tools;
using belnetor.Mde.Next.ViewModels;
using belnetor.Mde.Next.Views;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Xamarin.Forms;

namespace belnetor.Mde.Next.DataProviders
{
    public class PalettenDataProvider : BaseDataProvider
    {
        private readonly PalettenService _palService;

        public PalettenDataProvider(INavigation navigation) : base(navigation)
        {
            _palService = new PalettenService(navigation);
        }
        /// <summary>
        /// A null belegjahr is passed through unchanged to the service or the local query.
        /// </summary>
        private async Task<IEnumerable<PalettenItem>> GetPalette(long versandeinheit, short? belegjahr = null)
        {
            if (SettingsService.Online)
                return await _palService.Get(versandeinheit, belegjahr);
            else
                return PaletteData.Get(SettingsService.LocalConnection, null, SettingsService.Mandant, versandeinheit, belegjahr);
        }
        /// <summary>
        /// Item2 is the number of stock entries found. The result is (null, 0) when there are none,
        /// null itself when no entry is chosen, and (null, count) when the pallet cannot be loaded.
        /// For example, three entries, one of which is picked and loaded, give (pal, 3).
        /// </summary>
        public async Task<Tuple<PalettenItem, int>> GetPaletteToLagerplatz(string artikelnummer, int auspraegungId, int platzId, ArtikelMengenart mengeart)
        {
            PalettenBestandItem palBestandSelected = null;
            var palBestandList = await _palService.GetPalettenBestand(artikelnummer, auspraegungId, platzId, mengeart);

            int count = palBestandList.Count();
            if (count == 0) return new Tuple<PalettenItem, int>(null, 0);
            // With exactly one entry it is taken without showing a list; the template selector
            // below is only used when count is above 1.
            if (count == 1) palBestandSelected = palBestandList.First();

            PalettenBestandDataTemplateSelector dataSelector =
                new PalettenBestandDataTemplateSelector()
                {
                    StandardTemplate = Application.Current.Resources["PalettenBestand"] as DataTemplate,
                    VariantenTemplate = Application.Current.Resources["PalettenVarianteBestand"] as DataTemplate
                };

            if (count > 1)
            {
                PalettenBestandItem pb = await Navigation.NavigateToList<PalettenBestandItem>(AppResources.CaptionSelectArtikel, dataSelector, palBestandList.ToList());
                palBestandSelected = pb;
            }

            // This plain null differs from the (null, count) tuples, so callers must handle both
            // forms.
            if (palBestandSelected == null) return null;

            PalettenItem pal = await Get(palBestandSelected.Versandeinheit, palBestandSelected.BelegJahr);

            if (pal == null) return new Tuple<PalettenItem, int>(null, count);

            // For a non-simple pallet only the position whose StID equals the chosen entry's StId
            // is kept; First throws if no position matches.
            if(!pal.IsSimplePalette)
            {
                PalettenPosItem palPos = pal.Positionen.First(a => a.StID == palBestandSelected.StId);

                // The loaded pallet object is changed in place, so it no longer holds its other
                // positions.
                pal.Positionen.Clear();
                pal.Positionen.Add(palPos);
            }

            return new Tuple<PalettenItem, int>(pal, count);
        }

        /// <summary>
        /// An empty result returns a new empty list and a single pallet is returned without any
        /// page; mengeart is only passed to the multi-select view model.
        /// </summary>
        public async Task<IEnumerable<PalettenItem>> GetPalettenPositionenToLagerplatz(string artikelnummer, int auspraegungId, int platzId, ArtikelMengenart mengeart)
        {
            var palList = await _palService.GetPositionenBestand(artikelnummer, auspraegungId, platzId);

            if (!palList.Any()) return new List<PalettenItem>();
            if (palList.Count() == 1) return palList;

            var vm = new PalettenMultiSelectViewModel(Navigation)
            {
                Title = AppResources.CaptionSelectArtikel
            };
            vm.SetPalettenPositionen(palList.ToList(), mengeart);

            await Navigation.PushAsync(new PalettenMultiSelectPage(vm));

            // The selection is whatever the multi-select page completes ClosedTask with, cast to a
            // pallet sequence.
            palList = (IEnumerable<PalettenItem>)await vm.ClosedTask;

            return palList;
        }

        public async Task<PalettenItem> Get(long versandeinheit, short? belegjahr = null)
        {
            // Without the HasRvb database state no lookup is made and null is returned.
            if (!DatabaseState.HasRvb) return null;

            var pals = await GetPalette(versandeinheit, belegjahr);

            if (!pals.Any()) return null;

            // A single match is returned directly; several matches open a list under
            // CaptionSelectPalette so the user picks one.
            if (pals.Count() == 1) return pals.First();

            DataTemplate dt = Application.Current.Resources["PalettenSelect"] as DataTemplate;

            PalettenItem pal =
                await Navigation.NavigateToList<PalettenItem>(AppResources.CaptionSelectPalette, dt, pals.ToList());

            return pal;
        }
    }
}
