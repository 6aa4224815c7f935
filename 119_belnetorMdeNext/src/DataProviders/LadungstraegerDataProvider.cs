/*
 * Collects Ladungstraeger entries for a whole MdeBeleg or for a single position. It pushes an
 * ErfassungLadungstraegerPage and awaits the view model's ClosedTask. The public Request methods
 * first check the Belegart's query-mode bit flags and DatabaseState.HasRvb, load the master
 * Ladungstraeger list through Get, then merge the page result into the document or the position.
 * For a position, the proposal comes from the builder's stack, keyed by article and Auspraegung.
 * Otherwise it comes from the article's assigned Ladungstraeger plus a second one named in a
 * user-defined field. Confirmed results are pushed back onto that stack.
 */
using belnetor.Mde.Next.Builders;
using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.Resources;
using belnetor.Mde.Next.Services;
using belnetor.Mde.Next.ViewModels;
using belnetor.Mde.Next.Views;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Xamarin.Forms;
using Xamarin.Forms.Internals;

namespace belnetor.Mde.Next.DataProviders
{
    internal class LadungstraegerDataProvider : BaseDataProvider
    {
        private readonly LadungstraegerService _ltService;

        #region CTOR

        public LadungstraegerDataProvider(INavigation navigation) : base(navigation)
        {
            _ltService = new LadungstraegerService(Navigation);
        }

        #endregion

        /// <summary>
        /// The master list comes from the service online or from LadungstraegerData offline. On
        /// failure an info dialog is shown and null is returned, and the Request methods pass that
        /// null on to the view model.
        /// </summary>
        public async Task<IEnumerable<LadungstraegerItem>> Get()
        {
            try
            {
                if (SettingsService.Online) return await _ltService.Get();

                return LadungstraegerData.Get(SettingsService.LocalConnection, null, SettingsService.Mandant);
            }
            catch (Exception ex)
            {
                await DialogService.ShowInfoAsync(ex.Message);
                return null;
            }
        }

        /// <summary>
        /// Header-level page. The Beleg mode gets the return caption and any other mode gets the
        /// acceptance caption. A null ClosedTask result is passed back as null, which callers treat
        /// as cancellation.
        /// </summary>
        private async Task<IEnumerable<MdeBelegLadungstraeger>> RequestLadungstraeger(MdeBelegBuilderBase mdeBuilder, LadungstraegerVerursacher mode, IEnumerable<LadungstraegerItem> ladungstraegers, string subtitle)
        {
            var vm = new LadungstraegerListViewModel(Navigation, mdeBuilder, mode, ladungstraegers)
            {
                Title = mode == LadungstraegerVerursacher.Beleg ? AppResources.LadungstraegerRueckgabe : AppResources.LadungstraegerAnnahme,
                Subtitle = subtitle
            };
            var ltPage = new ErfassungLadungstraegerPage(vm);

            await Navigation.PushAsync(ltPage);

            var result = await vm.ClosedTask;
            if (result == null) return null;

            // The cast assumes ClosedTask completes with a sequence of MdeBelegLadungstraeger; any
            // other type throws InvalidCastException.
            return (IEnumerable<MdeBelegLadungstraeger>)result;
        }

        private async Task<IEnumerable<MdeBelegLadungstraeger>> RequestLadungstraegerPosition(MdeBelegPosition mdePos, IEnumerable<LadungstraegerItem> ladungstraegers, IEnumerable<MdeBelegPositionLadungstraeger> ladungstraegerVorschlag, string subtitle)
        {
            var ladungstraegerArtikel = new List<MdeBelegPositionLadungstraeger>();

            // Each proposal entry is rebuilt as a new object, so edits on the page do not change
            // the entries held on the stack.
            if (ladungstraegerVorschlag != null && ladungstraegerVorschlag.Any())
            {
                ladungstraegerVorschlag.ForEach(a => ladungstraegerArtikel.Add(new MdeBelegPositionLadungstraeger { Mandant = a.Mandant, Typ = a.Typ, Ladungstraeger = a.Ladungstraeger, IstHauptLadungstraeger = a.IstHauptLadungstraeger, Anzahl = a.Anzahl, Gewicht = a.Gewicht }));
            }
            else
            {
                // Without a proposal, the article's own Ladungstraeger are loaded with Anzahl 0.
                var dp = new ArtikelDataProvider(null);
                var lts = await dp.GetArtikelLadungstraeger(mdePos.Artikelnummer, mdePos.AuspraegungID);

                if (lts != null && lts.Any())
                {
                    lts.ForEach(a =>
                    {
                        var lt = new MdeBelegPositionLadungstraeger
                        {
                            Mandant = a.Mandant,
                            Typ = a.Typ,
                            Ladungstraeger = a.Ladungstraeger,
                            Anzahl = 0
                        };
                        ladungstraegerArtikel.Add(lt);
                    });
                    // The first assigned entry becomes the main carrier with Anzahl 1. For
                    // example, three assigned carriers give the counts 1, 0, 0.
                    ladungstraegerArtikel.FirstOrDefault().IstHauptLadungstraeger = true;
                    ladungstraegerArtikel.FirstOrDefault().Anzahl = 1;
                }

                // The second carrier named in USER_PalettenLadungstraeger2 is added only if it is
                // not already in the list and exists in the master list, both compared
                // case-insensitively. It is never added as the main carrier.
                string lt2 = mdePos.ArtikelItem.UserDefinedFields.Contains("USER_PalettenLadungstraeger2") ? mdePos.ArtikelItem.UserDefinedFields["USER_PalettenLadungstraeger2"].GetString() : string.Empty;

                if (!string.IsNullOrWhiteSpace(lt2) && !ladungstraegerArtikel.Exists(a => a.Ladungstraeger.ToLower() == lt2.ToLower()))
                {
                    var lt = ladungstraegers?.FirstOrDefault(a => a.Ladungstraeger.ToLower() == lt2.ToLower());
                    
                    if (lt != null) ladungstraegerArtikel.Add(new MdeBelegPositionLadungstraeger { Mandant = lt.Mandant, Ladungstraeger = lt.Ladungstraeger, Typ = lt.Typ, IstHauptLadungstraeger = false });
                }
            }

            try
            {
                // The page receives the prepared list as a preselection alongside the full master
                // list.
                var vm = new LadungstraegerListViewModel(Navigation, mdePos, ladungstraegers, ladungstraegerArtikel)
                {
                    Title = AppResources.Ladungstraeger,
                    Subtitle = subtitle
                };
                var ltPage = new ErfassungLadungstraegerPage(vm);

                await Navigation.PushAsync(ltPage);

                var result = await vm.ClosedTask;

                if (result == null) return null;

                return (IEnumerable<MdeBelegLadungstraeger>)result;
            }
            catch (Exception)
            {
                // Exceptions from navigation or from the page reach the caller unchanged.
                throw;
            }
        }

        public async Task<bool> RequestLadungstraeger(MdeBelegBuilderBase mdeBuilder, string subtitle)
        {
            // LadungstraegerAbfrageModus is a bit set. When both the MDE flag and the Beleg flag
            // are set, two pages open one after the other, MDE first.
            short mode = mdeBuilder.MdeBelegart.LadungstraegerAbfrageModus;

            // A mode of zero or below, or HasRvb being false, means there is nothing to ask, and
            // that counts as success.
            if (mode <= 0 || !DatabaseState.HasRvb) return true;

            var stamLts = await Get();

            if ((mode & (int)LadungstraegerVerursacher.MDE) != 0)
            {
                var lts = await RequestLadungstraeger(mdeBuilder, LadungstraegerVerursacher.MDE, stamLts, subtitle);

                // Cancelling a page returns false. If the MDE step already succeeded, its entries
                // stay in the document.
                if (lts == null) return false;
                
                // Only entries with the same Verursacher are replaced, so entries from the other
                // step are kept.
                mdeBuilder.MdeBeleg.Ladungstraeger.RemoveAll(a => a.Verursacher == (int)LadungstraegerVerursacher.MDE);
                mdeBuilder.MdeBeleg.Ladungstraeger.AddRange(lts);
            }

            if ((mode & (int)LadungstraegerVerursacher.Beleg) != 0)
            {
                var lts = await RequestLadungstraeger(mdeBuilder, LadungstraegerVerursacher.Beleg, stamLts, subtitle);
                
                if (lts == null) return false;

                mdeBuilder.MdeBeleg.Ladungstraeger.RemoveAll(a => a.Verursacher == (int)LadungstraegerVerursacher.Beleg);
                mdeBuilder.MdeBeleg.Ladungstraeger.AddRange(lts);
            }

            return true;
        }

        public async Task<bool> RequestPositionLadungstraeger(MdeBelegBuilderBase mdeBuilder, MdeBelegPosition mdePos, bool inputMenge, string subtitle)
        {
            // The position mode uses the same flags, but each flag covers one situation: the Beleg
            // flag during quantity input and the MDE flag otherwise.
            short mode = mdeBuilder.MdeBelegart.LadungstraegerAbfrageModusPosition;
            if (mode <= 0 || !DatabaseState.HasRvb) return true;
            
            // Wenn im Menge-Input ist, dann muss Mode 2 gesetzt sein
            if (inputMenge && (mode & (int)LadungstraegerVerursacher.Beleg) == 0) return true;
            
            // Wenn im Mengen-Iunput nicht ist, dann muss Mode 1 gesetzt sein
            if (!inputMenge && (mode & (int)LadungstraegerVerursacher.MDE) == 0) return true;

            // Builds the stack key; for example, article "A1" with Auspraegung 5 gives "a1:5".
            string key = $"{mdePos.Artikelnummer}:{mdePos.AuspraegungID}".ToLower();

            // The stack is read only when the position has no Ladungstraeger yet. With null,
            // RequestLadungstraegerPosition builds its proposal from the article's assignments
            // instead.
            var ladungstraegerVorschlag = !mdePos.Ladungstraeger.Any() ? mdeBuilder.GetLadungstraegerFromStack(key) : null;
            var stamLts = await Get();
            var lts = await RequestLadungstraegerPosition(mdePos, stamLts, ladungstraegerVorschlag, subtitle);

            if (lts == null) return false;

            mdePos.Ladungstraeger.Clear();
            // Results are converted to position entries. A missing Anzahl becomes 0, and Mandant
            // and Typ are not carried over.
            mdePos.Ladungstraeger.AddRange(lts.Select(a => new MdeBelegPositionLadungstraeger { Ladungstraeger = a.Ladungstraeger, Anzahl = a.Anzahl.GetValueOrDefault(), Gewicht = a.Gewicht, IstHauptLadungstraeger = a.IstHauptLadungstraeger }));
            // Storing the confirmed list makes it the proposal for the next empty position with
            // the same key.
            mdeBuilder.AddToLadungstraegerStack(key, mdePos.Ladungstraeger);

            return true;
        }
    }
}
