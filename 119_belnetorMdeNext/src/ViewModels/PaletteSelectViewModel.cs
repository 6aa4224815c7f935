/*
 * Flattens a tree of pallets (PalettenItem with positions and child pallets) into a list of
 * selectable rows, lets the user pick rows by tapping or by scanning, and prunes the tree to the
 * picked rows on submit. SetPalette builds PalettenList once and copies it into PalettenShowList,
 * which the view binds to. The tap and scan commands only change Selected and SortIndexSelected on
 * the shared row objects, then call RefreshPalettenShowList and raise GewichtGesamtShow.
 * SubmitCommand removes every unselected position or sub-pallet from Palette, pops the page and
 * sets _taskCompletionSource's result to the pruned Palette. MischpaletteAufloesenModus and the
 * multiselect flag must be set before SetPalette, because flattening reads both.
 */
using belnetor.Extensions.Data.FromSage;
using belnetor.Mde.Next.Builders;
using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.DataProviders;
using belnetor.Mde.Next.Resources;
using belnetor.Mde.Next.Services;
using MvvmHelpers.Commands;
using MvvmHelpers.Interfaces;
using System;
using System.Collections.Generic;
using System.Linq;
using Xamarin.Forms;

namespace belnetor.Mde.Next.ViewModels
{
    public class PaletteSelectViewModel : MdeBaseViewModel
    {
        #region Consts
        /// <summary>
        /// Each row's HierarchiePositionIndex is its nesting depth times this factor, so a pallet
        /// two levels below the root gets 16.
        /// </summary>
        private const int HierarchiePositionIndexFaktor = 8;
        #endregion

        #region Properties
        private string _scannerInput;
        private PaletteSelectFlatItem _selectedObject;
        private ArtikelMengenart _mengeart;

        
        public string ScannerInput
        {
            get => _scannerInput;
            set
            {
                _scannerInput = value;
                OnPropertyChanged(nameof(ScannerInput));
            }
        }
        public System.Windows.Input.ICommand SubmitScannerInputCommand { get; set; }
        public System.Windows.Input.ICommand ItemSelectedCommand { get; set; }
        public IAsyncCommand SubmitCommand { get; set; }
        
        /// <summary>
        /// Holds every flattened row in tree order and is what all commands read and change;
        /// PalettenShowList holds the same row objects for display.
        /// </summary>
        public List<PaletteSelectFlatItem> PalettenList { get; set; }
        public MvvmHelpers.ObservableRangeCollection<PaletteSelectFlatItem> PalettenShowList { get; set; } = new MvvmHelpers.ObservableRangeCollection<PaletteSelectFlatItem>();
        private MdeBelegartenItem _mdeBelegart;
        /// <summary>
        /// Values 2 and 4 preselect every row when multiselect is on; values 4 and 5 make the show
        /// list sort selected rows first. It is read during flattening, so it has to be set before
        /// SetPalette.
        /// </summary>
        public short MischpaletteAufloesenModus { get; set; }
        public LayoutOptions MdeUserHandMode { 
            // A missing user or Handmodus counts as 0 and gives EndAndExpand; any other value
            // gives StartAndExpand.
            get => (SettingsService.MdeUser?.Handmodus).GetValueOrDefault() == 0 ? LayoutOptions.EndAndExpand : LayoutOptions.StartAndExpand;
        }
        private bool _multiSelect;
        /// <summary>
        /// Set on the first submit that reaches navigation, so later submits return before popping
        /// again or setting the result a second time.
        /// </summary>
        private bool _submitted;


        public PaletteSelectFlatItem SelectedObject
        {
            get => _selectedObject;
            set
            {
                _selectedObject = value;
                OnPropertyChanged(nameof(SelectedObject));
            }
        }


        public PalettenItem Palette { get; set; }
        public string GewichtGesamtShow
        {
            // Sums Gewicht over selected rows only and formats it with three decimals; with no
            // list the sum is 0. The setter ignores its value and only raises the change
            // notification, which the commands raise directly.
            get => $"{AppResources.CaptionGewichtGesamt}: {(PalettenList?.Where(a => a.Selected).Sum(a => a.Gewicht)).GetValueOrDefault():N3} {AppResources.PhysikalischeGroesseGewicht}";
            set => OnPropertyChanged(nameof(GewichtGesamtShow));
        }
        #endregion

        #region ctor
        public PaletteSelectViewModel() : base()
        {

        }
        /// <summary>
        /// The builder is not stored; it is captured by the scanner command for input processing
        /// and validation, and only its Belegart is kept for barcode parsing.
        /// </summary>
        public PaletteSelectViewModel(INavigation nav, MdeBelegBuilderBase mdeBuilder, bool multiselect) : this()
        {
            _mdeBelegart = mdeBuilder.MdeBelegart;

            _multiSelect = multiselect;
            Navigation = nav;
            ItemSelectedCommand = new Command(() =>
            {
                try
                {
                    // In single-select mode every row with a StId is cleared first, so at most one
                    // position stays selected. Returning early skips the list refresh.
                    if (!_multiSelect)
                    {
                        foreach (var item in PalettenShowList.Where(a => a.StId != 0))
                            item.Selected = false;
                        // Because the tapped position was already cleared by the loop, tapping a
                        // selected position leaves it selected; rows with StId 0 are not cleared
                        // and simply toggle.
                        SelectedObject.Selected = !SelectedObject.Selected;
                        OnPropertyChanged(nameof(GewichtGesamtShow));
                        return;
                    }

                    var pal = Palette.GetPalette(SelectedObject.PalKey);
                    // Rows with StId 0 stand for a whole pallet, so the pallet and all pallets
                    // below it are toggled instead of one position.
                    if (SelectedObject.StId == 0)
                        ToggleSubItems(pal);
                    else
                    {
                        SelectedObject.Selected = !SelectedObject.Selected;
                        // The newest selection gets the current maximum plus one, for example 4
                        // when the highest is 3; deselecting resets it to 0, which moves the row
                        // to the end in the sorted modes 4 and 5.
                        if (SelectedObject.Selected)
                            SelectedObject.SortIndexSelected = PalettenList.Any() ? PalettenList.Max(a => a.SortIndexSelected) + 1 : 1;
                        else
                            SelectedObject.SortIndexSelected = 0;
                    }
                    RefreshPalettenShowList();
                    OnPropertyChanged(nameof(GewichtGesamtShow));
                }
                catch (Exception ex)
                { ShowError(ex.Message); }
                finally
                { SetFocus?.Invoke("FilterEntry"); }
            });
            SubmitScannerInputCommand = new AsyncCommand(async () =>
            {
                try
                {
                    // The builder may return a corrected input; it replaces the scanned text only
                    // when it is non-blank and differs other than in letter case.
                    var eindeutig = await mdeBuilder.ProcessUserInputEvent(BelegartenUserInputEvents.UserInputVeAuswahlFilter, ScannerInput);
                    if (eindeutig != null)
                    {
                        if (!string.IsNullOrWhiteSpace(eindeutig.Input) && eindeutig.Input.ToLower() != ScannerInput.ToLower()) ScannerInput = eindeutig.Input;
                    }
                    if (!string.IsNullOrWhiteSpace(ScannerInput))
                    {
                        // Selected rows are counted before matching so the end of the command can
                        // tell whether the scan selected anything new.
                        var anz = PalettenList.Count(a => a.Selected);

                        // When the parser returns a GTIN, rows are matched by article number;
                        // otherwise the raw text is matched against pallet keys, article numbers
                        // and EANs.
                        var dict = await ScannerInputService.Parse(ScanField.ArtikelnummerEANGTIN, ScannerInput, _mdeBelegart);
                        if (dict.ContainsKey("GTIN"))
                        {
                            var gtin = dict["GTIN"];
                            // The first tuple item holds the article; a failed lookup clears the
                            // input and returns before the count check, though focus is still
                            // reset in finally.
                            var artInit = await new ArtikelDataProvider(Navigation) { Title = AppResources.CaptionSelectArtikel }.LookupAsync(0, 0, gtin, false, false);
                            if (artInit == null)
                            {
                                ShowError(string.Format(AppResources.ErrorArtikelEanNveFailedToInit, gtin));
                                ScannerInput = null;
                                return;
                            }
                            foreach (var palItem in PalettenList)
                            {
                                // The builder's validation runs only for rows whose article number
                                // matches, since the && short-circuits, and once per such row.
                                if ((!string.IsNullOrEmpty(palItem.Artikelnummer) && palItem.Artikelnummer.ToLower() == artInit.Item1.Artikelnummer.ToLower()) && await mdeBuilder.ValidateEvent(BelegartenSubmitEvents.SubmitVeAuswahlFilter, ScannerInput) == true)
                                {
                                    // Matching rows are selected in both modes.
                                    palItem.Selected = true;
                                    palItem.SortIndexSelected = PalettenList.Any() ? PalettenList.Max(a => a.SortIndexSelected) + 1 : 1;
                                }
                            }
                        }
                        else
                        {
                            // A 20-character input starting with 00 keeps its last 18 characters.
                            // A 15- or 16-character input loses a leading 01 and then a leading
                            // 02, so 0102 followed by 12 characters leaves those 12.
                            if (ScannerInput.StartsWith("00") && ScannerInput.Length == 20)
                                ScannerInput = ScannerInput.Substring(2);
                            if (ScannerInput.Length == 15 || ScannerInput.Length == 16)
                            {
                                if (ScannerInput.StartsWith("01"))
                                    ScannerInput = ScannerInput.Substring(2);
                                if (ScannerInput.StartsWith("02"))
                                    ScannerInput = ScannerInput.Substring(2);
                            }
                            foreach (var palItem in PalettenList)
                            {
                                // A scan matches the exact key, a bare Versandeinheit (scanning
                                // 123 matches key 123:<Belegjahr>), the article number ignoring
                                // case, or any stored EAN, which were all lowercased when the row
                                // was built.
                                if ((palItem.PalKey == ScannerInput || palItem.PalKey.StartsWith(ScannerInput + ":") || (!string.IsNullOrWhiteSpace(palItem.Artikelnummer) && palItem.Artikelnummer.ToLower() == ScannerInput.ToLower()) || palItem.EANNummern.Exists(a => a.ToLower() == ScannerInput.ToLower())) && await mdeBuilder.ValidateEvent(BelegartenSubmitEvents.SubmitVeAuswahlFilter, ScannerInput) == true)
                                {
                                    palItem.Selected = true;
                                    palItem.SortIndexSelected = PalettenList.Any() ? PalettenList.Max(a => a.SortIndexSelected) + 1 : 1;
                                }
                            }
                        }
                        // The error also appears when every matching row was already selected,
                        // because the selected count is then unchanged.
                        if (anz == PalettenList.Count(a => a.Selected)) ShowError(string.Format(AppResources.ErrorArtikelEanNveFailedToInit, ScannerInput));
                        ScannerInput = null;
                        RefreshPalettenShowList();
                        OnPropertyChanged(nameof(GewichtGesamtShow));
                    }
                }
                catch (Data.BarCodeParserException parsex)
                { ShowError(AppResources.ErrorInvalidInput + " " + parsex.Message); }
                catch (Exception ex)
                { ShowError(ex.Message); }
                finally
                {
                    SetFocus?.Invoke("FilterEntry");
                }
            });
            SubmitCommand = new AsyncCommand(async () =>
            {
                try
                {

                    // Only unselected rows drive the pruning. In a mixed pallet the position with
                    // the row's StId is removed; a row with no such position, or any unselected
                    // row of a pallet that is not mixed, detaches that whole pallet from its
                    // parent.
                    foreach (var palItem in PalettenList.Where(a => !a.Selected))
                    {
                        var pal = Palette.GetPalette(palItem.PalKey);
                        if (pal == null) continue;
                        if (pal.IsMischPalette)
                        {
                            // A row without a matching position stands for the whole pallet,
                            // which is then detached below.
                            var remove = pal.Positionen.FirstOrDefault(a => a.StID == palItem.StId);
                            if (remove != null)
                            {
                                pal.Positionen.Remove(remove);
                                continue;
                            }
                        }

                        // The parent is found through the pallet's Vater key; a top-level pallet
                        // has no parent in the tree, so it is skipped and stays in place.
                        var parPal = Palette.GetPalette(PalettenItem.GetCollectionKey(pal.VaterVersandeinheit.GetValueOrDefault(), pal.VaterBelegjahr.GetValueOrDefault()));
                        if (parPal == null) continue;

                        parPal.ChildPaletten.Remove(pal);
                    }
                    // A second submit while the page is popping is ignored.
                    if (_submitted) return;
                    _submitted = true;
                    await Navigation.PopAsync();
                    // The result is set only after the page has been popped, handing the pruned
                    // tree, not a copy, to whoever awaits it.
                    _taskCompletionSource.SetResult(Palette);
                }
                catch (Exception ex)
                { ShowError(ex.Message); }
            });
        }
        #endregion

        #region Methods
        /// <summary>
        /// This must run before any command is used, because every command reads PalettenList and
        /// Palette. _mengeart is assigned before flattening, so the quantities built here are
        /// computed with the given Mengenart.
        /// </summary>
        public void SetPalette(PalettenItem palette, ArtikelMengenart mengeart, bool untieMischPalette)
        {
            Palette = palette;
            _mengeart = mengeart;
            PalettenList = new List<PaletteSelectFlatItem>();
            // Flattening starts at depth 0 with no parent row; rows are added in the order the
            // recursion visits them.
            PalettenList.AddRange(ToPaletteSelectFlatItems(null, null, palette, untieMischPalette, 0));

            RefreshPalettenShowList();
        }
        /// <summary>
        /// Builds one row per position; its key uses the position's Versandeinheit and Belegjahr,
        /// and Menge is converted from MengeBasis into the Mengenart given to SetPalette, with a
        /// missing MengeBasis counting as 0.
        /// </summary>
        private PaletteSelectFlatItem ToPaletteSelectItem(PaletteSelectFlatItem parent, PalettenPosItem pos, int? freigabeStatus, int index)
        {
            var result = new PaletteSelectFlatItem()
            {
                Parent = parent,
                HierarchiePositionIndex = index * HierarchiePositionIndexFaktor,
                StId = pos.StID,
                VeNummer = pos.Versandeinheit.ToString(),
                PalKey = $"{pos.Versandeinheit}:{pos.Belegjahr}",
                Selected = (MischpaletteAufloesenModus == 2 || MischpaletteAufloesenModus == 4) && _multiSelect,
                Artikelnummer = pos.Artikelnummer,
                Bezeichnung1 = pos.Bezeichnung1,
                Menge = new MengenCalculator(pos.ArtikelItem).GetMenge(pos.MengeBasis.GetValueOrDefault(), _mengeart),
                Mengeneinheit = pos.Mengeneinheit,
                Gewicht = pos.Bruttogewicht.GetValueOrDefault(),
                Freigabestatus = freigabeStatus,
                Position = true
            };
            // EANs are stored lowercased so the scanner comparison only has to lowercase the
            // input.
            if (!string.IsNullOrWhiteSpace(pos.EANHandelseinheit)) result.EANNummern.Add(pos.EANHandelseinheit.ToLower());
            if (!string.IsNullOrWhiteSpace(pos.EANHandelseinheitIndustrie)) result.EANNummern.Add(pos.EANHandelseinheitIndustrie.ToLower());
            if (!string.IsNullOrWhiteSpace(pos.EANVerbrauchereinheit)) result.EANNummern.Add(pos.EANVerbrauchereinheit.ToLower());
            return result;
        }
        private List<PaletteSelectFlatItem> ToPaletteSelectFlatItems(List<PaletteSelectFlatItem> list, PaletteSelectFlatItem parent, PalettenItem palette, bool untieMischPalette, int index)
        {
            // Rows start selected only in modes 2 and 4 with multiselect on; those rows also get
            // increasing SortIndexSelected values, so they keep tree order when sorted.
            var multiselect = (MischpaletteAufloesenModus == 2 || MischpaletteAufloesenModus == 4) && _multiSelect;
            if (list == null)
                list = new List<PaletteSelectFlatItem>();

            // A pallet without positions still gets one row, marked Vater, so it can be selected
            // and pruned like the others.
            if (palette.Positionen.Count == 0)
            {
                PaletteSelectFlatItem item = new PaletteSelectFlatItem()
                {
                    Parent = parent,
                    HierarchiePositionIndex = index * HierarchiePositionIndexFaktor,
                    VeNummer = palette.Versandeinheit.ToString(),
                    PalKey = $"{palette.Versandeinheit}:{palette.Belegjahr}",
                    Freigabestatus = palette.FreigabeStatus,
                    Selected = multiselect,
                    SortIndex = list.Any() ? list.Max(a => a.SortIndex) + 1 : 1,
                    Vater = true
                };
                if (multiselect) item.SortIndexSelected = list.Any() ? list.Max(a => a.SortIndexSelected) + 1 : 1;

                list.Add(item);
            }

            // A mixed pallet that is not to be split shows as a single row instead of its
            // positions; selecting or leaving it out decides the whole pallet on submit.
            if (palette.IsMischPalette && !untieMischPalette)
            {

                PaletteSelectFlatItem item = new PaletteSelectFlatItem()
                {
                    Parent = parent,
                    HierarchiePositionIndex = index * HierarchiePositionIndexFaktor,
                    VeNummer = palette.Versandeinheit.ToString(),
                    PalKey = $"{palette.Versandeinheit}:{palette.Belegjahr}",
                    Freigabestatus = palette.FreigabeStatus,
                    Artikelnummer = "<Mischpalette>",
                    Selected = multiselect,
                    SortIndex = list.Any() ? list.Max(a => a.SortIndex) + 1 : 1,
                    Misch = true
                };
                if (multiselect) item.SortIndexSelected = list.Any() ? list.Max(a => a.SortIndexSelected) + 1 : 1;

                list.Add(item);
            }
            else
            {
                foreach (var pos in palette.Positionen.OrderBy(p => p.StID))
                {
                    var itemPos = ToPaletteSelectItem(parent, pos, palette.FreigabeStatus, index);
                    // SortIndex counts up across the shared list, so rows are numbered 1, 2, 3 in
                    // the order they were added, over all depths.
                    itemPos.SortIndex = list.Any() ? list.Max(a => a.SortIndex) + 1 : 1;
                    if (multiselect) itemPos.SortIndexSelected = list.Any() ? list.Max(a => a.SortIndexSelected) + 1 : 1;

                    list.Add(itemPos);
                }
            }
            // Child pallets are visited by descending VaterPosIndex, one level deeper. The same
            // parent is handed down, so nested rows carry the same Parent as the top level, and
            // depth is kept only in HierarchiePositionIndex.
            foreach (var child in palette.ChildPaletten.OrderByDescending(p=>p.VaterPosIndex))
                ToPaletteSelectFlatItems(list, parent, child, untieMischPalette, index + 1);

            return list;
        }

        private void ToggleSubItems(PalettenItem pal)
        {
            if (pal == null) return;
            // Only the first row with this key is toggled; a pallet whose positions share its key
            // gets only that first row flipped.
            var item = PalettenList.Find(a => a.PalKey == pal.PalKey);
            if (item != null)
            {
                item.Selected = !item.Selected;
                if (item.Selected)
                    item.SortIndexSelected = PalettenList.Any() ? PalettenList.Max(a => a.SortIndexSelected) + 1 : 1;
                else
                    item.SortIndexSelected = 0;
            }

            // Each child pallet is toggled on its own, so a child that was selected before becomes
            // unselected rather than following the parent's new state.
            foreach (var child in pal.ChildPaletten)
                ToggleSubItems(child);
        }
        private void RefreshPalettenShowList()
        {
            // The show list is filled from PalettenList only the first time; afterwards the same
            // row objects stay in it in their original order.
            if (!PalettenShowList.Any())
                PalettenShowList.AddRange(PalettenList, System.Collections.Specialized.NotifyCollectionChangedAction.Add);
            
            // In modes 4 and 5 the list is rebuilt on every refresh: the highest SortIndexSelected
            // comes first, so the newest selections lead, and unselected rows (0) follow in tree
            // order.
            if (MischpaletteAufloesenModus == 4 || MischpaletteAufloesenModus == 5)
            {
                PalettenShowList.Clear();
                PalettenShowList.AddRange(PalettenList.OrderByDescending(a => a.SortIndexSelected).ThenBy(a => a.SortIndex), System.Collections.Specialized.NotifyCollectionChangedAction.Add);
            }
        }

        #endregion
    }
}
