/*
 * Each document and scanned-position operation goes either to MdeBelegService, when
 * SettingsService.Online is set, or to the local data classes on SettingsService.LocalConnection,
 * so callers use one API in both modes. The Online flag is read on every call, so switching it
 * takes effect at once without creating a new provider. The three scanned-position writes,
 * ShowErfassteBelege and the two Generate methods catch exceptions and show the message in an info
 * dialog. The remaining methods let exceptions reach the caller. Some operations exist only
 * online: offline they return an empty sequence or null, or do nothing.
 */
using belnetor.Extensions.Data.FromSage;
using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.Data.Item;
using belnetor.Mde.Next.Resources;
using belnetor.Mde.Next.Services;
using belnetor.Mde.Next.Tools;
using belnetor.Mde.Next.ViewModels;
using belnetor.Mde.Next.Views;
using MvvmHelpers.Commands;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Xamarin.Forms;

namespace belnetor.Mde.Next.DataProviders
{
    public class MdeBelegDataProvider : BaseDataProvider
    {
        /// <summary>
        /// Created with the provider's navigation and used for every online branch;
        /// ShowErfassteBelege creates its own MdeBelegService when a list entry is selected.
        /// </summary>
        private readonly MdeBelegService _mdeBelegService;

        public MdeBelegDataProvider(INavigation navigation) : base(navigation)
        {
            _mdeBelegService = new MdeBelegService(navigation);
        }

        #region Scanne Positionen

        public async Task InsertGescanntePositionen(IEnumerable<GescanntePositionItem> positionen)
        {
            try
            {
                if (SettingsService.Online)
                {
                    await _mdeBelegService.InsertGescanntePositionen(positionen);
                }
                else
                {
                    GescanntePositionenData.Save(SettingsService.LocalConnection, null, positionen);
                }
            }
            catch (Exception exc)
            {
                // The exception is swallowed after the dialog, so the returned task completes
                // normally and the caller cannot tell success from failure.
                await DialogService.ShowInfoAsync(exc.Message);
            }
        }

        public async Task DeleteGescanntePositionen(IEnumerable<GescanntePositionItem> positionen)
        {
            try
            {
                if (SettingsService.Online)
                {
                    await _mdeBelegService.DeleteGescanntePositionen(positionen);
                }
                else
                {
                    GescanntePositionenData.DeletePositions(SettingsService.LocalConnection, null, positionen);
                }
            }
            catch (Exception exc)
            {
                await DialogService.ShowInfoAsync(exc.Message);
            }
        }

        /// <summary>
        /// A single position identifies the whole document whose scanned positions are removed;
        /// offline this maps to GescanntePositionenData.DeleteBeleg.
        /// </summary>
        public async Task DeleteGescanntePositionen4Beleg(GescanntePositionItem position)
        {
            try
            {
                if (SettingsService.Online)
                {
                    await _mdeBelegService.DeleteGescanntePositionen4Beleg(position);
                }
                else
                {
                    GescanntePositionenData.DeleteBeleg(SettingsService.LocalConnection, null, position);
                }
            }
            catch (Exception exc)
            {
                await DialogService.ShowInfoAsync(exc.Message);
            }
        }

        /// <summary>
        /// Unlike the other scanned-position methods there is no try/catch here, so service or
        /// local-store exceptions propagate to the caller.
        /// </summary>
        public async Task ClearUnusedGescanntePositionen(GescanntePositionItem positionen)
        {
            if (SettingsService.Online)
            {
                await _mdeBelegService.ClearUnusedGescanntePositionen(positionen);
            }
            else
            {
                GescanntePositionenData.ClearUnreferenced(SettingsService.LocalConnection, null, positionen);
            }
        }
        #endregion


        /// <summary>
        /// mdeBelegart is only used by the offline save; the online service receives just the
        /// document and the two modes.
        /// </summary>
        public async Task SaveBeleg(MdeBeleg beleg, MdeBelegartenItem mdeBelegart, SollBelegUpdateMode mode, SollBelegSperrMode sperrMode)
        {
            if (SettingsService.Online)
            {
                await _mdeBelegService.SaveBeleg(beleg, mode, sperrMode);
            }
            else
            {
                beleg.UpdateKeys();
                // Offline image ids continue after the highest id already stored locally. For
                // example, with maxId 7, two header images and one position image get 8, 9 and 10.
                // Header images are numbered first, then position images in PositionenFlattern
                // order.
                int maxId = MdebelegeBuilderData.MaxId(SettingsService.LocalConnection, null);
               
                foreach (MdeBelegeBilderItem bild in beleg.Bilder) bild.Id = ++maxId;
                // Ids are written into the in-memory objects before MdeBelegeData.Save runs, so
                // they stay set on the document even if the save then throws.
                foreach (MdeBelegeBilderItem bild in beleg.PositionenFlattern().SelectMany(a => a.Bilder)) bild.Id = ++maxId;

                MdeBelegeData.Save(SettingsService.LocalConnection, null, beleg, mdeBelegart, mode, sperrMode);
            }
        }
        #region Eintäge löschen

        /// <summary>
        /// Offline this returns without doing anything, so error entries can only be cleared on the
        /// server.
        /// </summary>
        public async Task ClearError(int sessionId, string machineId, long mdeBelId)
        {
            if (!SettingsService.Online) return;
            await _mdeBelegService.ClearError(sessionId, machineId, mdeBelId);
        }
        #endregion


        #region MDE Belege

        /// <summary>
        /// The two branches filter differently: online passes machineId, Standort and silent, while
        /// offline ignores machineId and silent and filters by Mandant, Kennzeichen, user name and
        /// Standort.
        /// </summary>
        public async Task<IEnumerable<MdeBelegListItem>> GetSollbelege(MdeBelegartenItem mdeBelegart, string machineId, bool silent = false)
        {
            if (SettingsService.Online)
                return await _mdeBelegService.GetSollbelege(mdeBelegart, machineId, SettingsService.MdeUser.Standort, silent);
            else
                return MdeBelegeData.GetSollBelegeHeaders(SettingsService.LocalConnection, null, SettingsService.Mandant, mdeBelegart.Kennzeichen, SettingsService.MdeUser.UserName, SettingsService.MdeUser.Standort);
        }

        /// <summary>
        /// No counts are computed from the local store; offline the result is always empty.
        /// </summary>
        public async Task<IEnumerable<SollBelegeCounter>> GetSollbelegeAnzahl(IEnumerable<MdeBelegartenItem> mdeBelegart, string machineId, bool silent = false)
        {
            if (SettingsService.Online)
                return await _mdeBelegService.GetSollbelegeAnzahl(mdeBelegart, machineId, SettingsService.MdeUser.Standort,silent);
           else
                return Enumerable.Empty<SollBelegeCounter>();
        }
        /// <summary>
        /// Offline ignores silent and filters by Mandant, Kennzeichen and Standort; neither branch
        /// filters by user.
        /// </summary>
        public async Task<IEnumerable<MdeBelegListItem>> GetIVbelege(MdeBelegartenItem mdeBelegart, bool silent = false)
        {
            if (SettingsService.Online)
                return await _mdeBelegService.GetIVbelege(mdeBelegart, SettingsService.MdeUser.Standort, silent);
            else
                return MdeBelegeData.GetIVBelegeHeaders(SettingsService.LocalConnection, null, SettingsService.Mandant, mdeBelegart.Kennzeichen, SettingsService.MdeUser.Standort);
        }

        public async Task<MdeBeleg> GetSollBeleg(int sessionId, string machineId, long mdeBelId)
        {
            if (SettingsService.Online)
                return await _mdeBelegService.GetSollBeleg(sessionId, machineId, mdeBelId);
            else
                return MdeBelegeData.Get(SettingsService.LocalConnection, null, SettingsService.Mandant, sessionId, machineId, mdeBelId);
        }
                
        /// <summary>
        /// Recorded documents are only available from the server for the current user name; offline
        /// the list is empty.
        /// </summary>
        public async Task<IEnumerable<MdeBelegListItem>> GetErfassteBelege()
        {
            if (SettingsService.Online)
                return await _mdeBelegService.GetErfassteBelege(SettingsService.MdeUser.UserName, false);
            else
                return Enumerable.Empty<MdeBelegListItem>();
        }

        /// <summary>
        /// The method awaits vm.ClosedTask, so it completes only after the list page has been
        /// closed; any exception while building, loading or pushing the page ends in an info
        /// dialog.
        /// </summary>
        public async Task ShowErfassteBelege()
        {
            try
            {
                // With as, the template is null if the resource key is missing or holds another
                // type.
                DataTemplate dt = Application.Current.Resources["ErfassteBeleg"] as DataTemplate;

                ListViewWithFilterViewModel<MdeIstBelegListItemViewModel> vm =
                    new ListViewWithFilterViewModel<MdeIstBelegListItemViewModel>(Navigation)
                    {
                        Title = AppResources.MyLastMdeBelege,
                        Title2 = SettingsService.MdeUser.UserName,
                        PageSize = 100,
                        ItemTemplate = dt,
                        SearchCaption = AppResources.CaptionFilter,
                        GetDataFunction = async (p, ps) =>
                        {
                            // The paging arguments p and ps are ignored: every entry is loaded at
                            // once, TotalItems equals the full count, and a null result from
                            // GetErfassteBelege becomes an empty list.
                            var belege = new List<MdeBelegListItem>();
                            IEnumerable<MdeBelegListItem> belegeErfasst = await GetErfassteBelege();
                            if (belegeErfasst != null) belege.AddRange(belegeErfasst);
                            
                            SearchResult<MdeIstBelegListItemViewModel> res = new SearchResult<MdeIstBelegListItemViewModel>()
                            {
                                Items = belege.Select(a => new MdeIstBelegListItemViewModel(Navigation, a)),
                                TotalItems = belege.Count
                            };

                            return await Task.FromResult(res);
                        }
                    };

                vm.ItemSelectedCommand = new AsyncCommand(async () =>
                {
                    MdeIstBelegListItemViewModel vmSub = vm.SelectedObject;
                    if (vmSub == null) return;

                    // The full document is fetched from a new MdeBelegService rather than through
                    // GetSollBeleg, so the Online setting is not consulted here.
                    MdeBeleg mdeBeleg = await new MdeBelegService(Navigation).GetSollBeleg(vmSub.BelegItem.SessionID, vmSub.BelegItem.MachineID, vmSub.BelegItem.MdeBelID);

                    // Blank parts are dropped before joining. An Empfaenger of "A" with a blank
                    // Matchcode gives "A"; with both set, the result is "A", the separator from
                    // AppResources.TrennzeichenPunkt, then the Matchcode.
                    string subTitle = string.Join(AppResources.TrennzeichenPunkt, new List<string>
                        {
                            mdeBeleg.Empfaenger,
                            mdeBeleg.Matchcode
                        }.Where(a => !string.IsNullOrWhiteSpace(a)));

                    var vmBelegInfo = new MdeBelegInfoVewModel(Navigation, mdeBeleg)
                    {
                        Title = mdeBeleg.MdeBelegart,
                        Subtitle = subTitle
                    };

                    await Navigation.PushAsync(new MdeBelegInfoPage(vmBelegInfo));
                });

                // An entry matches if any of Feld1 to Feld5 contains the filter text, ignoring
                // case. Null fields count as empty strings. vm.Filter itself must not be null,
                // since ToUpper is called on it.
                vm.FilterFunction = v => (v.BelegItem.Feld1 ?? "").ToUpper().Contains(vm.Filter.ToUpper()) ||
                                         (v.BelegItem.Feld2 ?? "").ToUpper().Contains(vm.Filter.ToUpper()) ||
                                         (v.BelegItem.Feld3 ?? "").ToUpper().Contains(vm.Filter.ToUpper()) ||
                                         (v.BelegItem.Feld4 ?? "").ToUpper().Contains(vm.Filter.ToUpper()) ||
                                         (v.BelegItem.Feld5 ?? "").ToUpper().Contains(vm.Filter.ToUpper());

                // Data is loaded before the page is pushed, so the list is already filled when it
                // appears.
                await vm.GetDataCommand.ExecuteAsync();
                await Navigation.PushAsync(new ListViewWithFilterPage(vm));
                await vm.ClosedTask;
            }
            catch (Exception exc)
            {
                await DialogService.ShowInfoAsync(exc.Message);
            }
        }
        #endregion

        #region Beleg Hilfefunktionen

        /// <summary>
        /// Offline no list is generated and null is returned without a dialog; online a failure
        /// also yields null after an info dialog, so null covers both cases.
        /// </summary>
        public async Task<MdeBeleg> GenerateStuecklistenSollBeleg(string artikelnummer, int auspraegungId, string belegkennzeichen, decimal menge2Produce, bool silent = false)
        {
            if (SettingsService.Online)
            {
                try
                {
                    var sollBeleg = await _mdeBelegService.GenerateStuecklistenSollBeleg(artikelnummer, auspraegungId, belegkennzeichen, menge2Produce, silent);
                    if (sollBeleg == null) return null;

                    // Each position gets a back-reference to the generated header before the
                    // document is handed out.
                    foreach (MdeBelegPosition pos in sollBeleg.Positionen) pos.Parent = sollBeleg;
                    return sollBeleg;
                }
                catch (Exception exc)
                {
                    await DialogService.ShowInfoAsync(exc.Message);
                    return null;
                }
            }

            return null;
        }

        public async Task<MdeBeleg> GenerateAbfSollBeleg(bool vk, string belegkennzeichen, string empfaenger, int vorgangId, int validDays, bool silent = false)
        {
            if (SettingsService.Online)
            {
                try
                {
                    // vk selects the string passed to the service: true gives "VK" and false gives
                    // "EK".
                    var sollBeleg = await _mdeBelegService.GenerateAbfSollBeleg(vk ? "VK" : "EK", belegkennzeichen, empfaenger, vorgangId, validDays, silent);
                    if (sollBeleg == null) return null;

                    // The generated document is flagged IsVirtuell before the positions are linked
                    // back to it.
                    sollBeleg.IsVirtuell = true;
                    foreach (MdeBelegPosition pos in sollBeleg.Positionen) pos.Parent = sollBeleg;
                    return sollBeleg;
                }
                catch (Exception exc)
                {
                    await DialogService.ShowInfoAsync(exc.Message);
                    return null;
                }
            }

            return null;
        }
        #endregion
    }
}
