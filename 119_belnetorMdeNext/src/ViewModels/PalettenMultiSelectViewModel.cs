/*
 * Backs a page where the user picks palette positions from a flat list, either by tapping rows or
 * by scanning codes, and hands the chosen palettes back. SetPalettenPositionen must run first: it
 * builds PalettenShowList with one row per position, with quantities in the given unit. A scan
 * either resolves a GTIN through an article lookup and marks rows with that article number, or
 * trims the raw input and matches it against palette keys, article numbers and EANs. Submitting
 * pops the page and completes _taskCompletionSource with the PaletteItem of each selected row, so
 * a palette appears once per selected position.
 */
using belnetor.Extensions.Data.FromSage;
using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.DataProviders;
using MvvmHelpers;
using MvvmHelpers.Commands;
using MvvmHelpers.Interfaces;
using System;
using System.Collections.Generic;
using System.Linq;
using Xamarin.Forms;

namespace belnetor.Mde.Next.ViewModels
{
    public class PalettenMultiSelectViewModel : MdeBaseViewModel
    {
        /// <summary>
        /// Set on the first submit and never reset, so later submits do nothing.
        /// </summary>
        private bool _submitted;
        private string _scannerInput;
        private System.Windows.Input.ICommand _itemSelectedCommand;
        private PaletteSelectFlatItem _selectedObject;
        /// <summary>
        /// Unit used by ToPaletteSelectItem to convert each position's base quantity.
        /// </summary>
        private ArtikelMengenart _mengeart;

        public string ScannerInput
        {
            get => _scannerInput;
            set 
            { 
                _scannerInput = value;
                OnPropertyChanged();
            }
        }
        public System.Windows.Input.ICommand SubmitScannerInputCommand { get; set; }

        public System.Windows.Input.ICommand ItemSelectedCommand 
        { 
            get => _itemSelectedCommand;
            set
            {
                _itemSelectedCommand = value;
                OnPropertyChanged();
            }
        }
        public IAsyncCommand SubmitCommand { get; set; }

        public Dictionary<string,PalettenPosItem> PalettenPositionen { get; set; }

        public ObservableRangeCollection<PaletteSelectFlatItem> PalettenShowList { get; set; }

        public LayoutOptions MdeUserHandMode
        {
            get
            {
                //pruefen, ob der user 1 hand modus hat
                return (SettingsService.MdeUser?.Handmodus).GetValueOrDefault() == 0
                    ? LayoutOptions.EndAndExpand
                    : LayoutOptions.StartAndExpand;
            }
        }

        public PaletteSelectFlatItem SelectedObject
        {
            get => _selectedObject;
            set
            {
                _selectedObject = value;
                OnPropertyChanged(); 
            }
        }

        public PalettenMultiSelectViewModel()
        {
            
        }

        public PalettenMultiSelectViewModel(INavigation nav)
            : this()
        {
            Navigation = nav;
            ItemSelectedCommand =
                new Command(() =>
                {
                    // Toggles the tapped row, then moves focus back to the filter entry so the
                    // next scan lands there.
                    SelectedObject.Selected = !SelectedObject.Selected;
                    SetFocus?.Invoke("FilterEntry");
                });

            SubmitScannerInputCommand = new AsyncCommand(async () =>
            {
                try
                {
                    if (!string.IsNullOrWhiteSpace(ScannerInput))
                    {
                        // Parse returns a dictionary of barcode parts; only the GTIN key is used
                        // here.
                        var barcodeResult = await ScannerInputService.Parse(ScanField.Artikel, ScannerInput, null);
                        if (barcodeResult.ContainsKey("GTIN"))
                        {
                            var artikelString = barcodeResult["GTIN"];
                            var artikel = await new ArtikelDataProvider(Navigation)
                            {
                                Title = Resources.AppResources.CaptionSelectArtikel
                            }.LookupAsync(search: artikelString);
                            // When the lookup finds no article, the error names the scanned value,
                            // the input is cleared and the finally block still restores focus.
                            if (artikel == null)
                            {
                                this.ShowError(string.Format(Resources.AppResources.ErrorArtikelEanNveFailedToInit, artikelString));
                                ScannerInput = null;
                                return;
                            }

                            // Scans only ever set Selected to true; rows are deselected only by
                            // tapping.
                            foreach (var item in PalettenShowList)
                            {
                                if (item.Artikelnummer.ToLower() == artikel.Item1.Artikelnummer.ToLower())
                                    item.Selected = true;
                            }

                        }
                        else
                        {
                            //inputs mit 00 am anfang die EAN laenge haben, muessen, die fuehrenden nullen entfernt werden
                            if (ScannerInput.StartsWith("00") && ScannerInput.Length == 20)
                                ScannerInput = ScannerInput.Substring(2);
                            //NVEs muessen, wenn sie 15 oder 16 stellen haben, von ihren Barcodeteilen befreit werden
                            if (ScannerInput.Length == 15 || ScannerInput.Length == 16)
                            {
                                // The 02 check runs on the already shortened value, so a
                                // 16-character "0102…" loses both prefixes and ends at 12
                                // characters, while a 20-character "00…" input becomes 18
                                // characters and skips this block.
                                if (ScannerInput.StartsWith("01"))
                                    ScannerInput = ScannerInput.Substring(2);
                                if (ScannerInput.StartsWith("02"))
                                    ScannerInput = ScannerInput.Substring(2);
                            }
                            foreach (var item in PalettenShowList)
                            {
                                // PalKey has the form Versandeinheit:Belegjahr:StID, so scanning
                                // only the shipping unit number, such as "4711", matches "4711:…"
                                // and selects every position of that unit.
                                if (item.PalKey == ScannerInput || item.PalKey.StartsWith(ScannerInput + ":"))
                                    item.Selected = true;
                                // Article number and EAN comparisons ignore case through ToLower,
                                // and one input can select rows through several of these checks.
                                if (item.Artikelnummer.ToLower() == ScannerInput.ToLower())
                                    item.Selected = true;
                                if (item.EANNummern.Exists(a => a.ToLower() == ScannerInput.ToLower()))
                                    item.Selected = true;
                            }
                        }

                        // Clearing happens only after a scan without an exception; on an exception
                        // the input stays in the field.
                        ScannerInput = null;
                    }
                }
                catch(Exception ex)
                {
                    this.ShowError(ex.Message);
                }
                finally
                {
                    SetFocus?.Invoke("FilterEntry");
                }
            });

            SubmitCommand = new AsyncCommand(async () =>
            {
                try
                {
                    // Guards against double taps that would pop the page twice.
                    if (_submitted) return;
                    _submitted = true;
                    // The page is popped before the result is set, so awaiting code resumes after
                    // navigation has finished.
                    await Navigation.PopAsync();
                    _taskCompletionSource.SetResult(PalettenShowList.Where(a=>a.Selected).Select(a=>a.PaletteItem).ToList());
                }
                catch (Exception ex)
                {
                    this.ShowError(ex.Message);
                }
            });
        }

        public void SetPalettenPositionen(IEnumerable<PalettenItem> paletten, ArtikelMengenart mengeart)
        {
            // The unit is stored before the rows are built, so the quantities use this mengeart.
            _mengeart= mengeart;
            // Each call starts a new collection, so earlier rows and their selections are
            // discarded.
            PalettenShowList = new ObservableRangeCollection<PaletteSelectFlatItem>();
            foreach (var item in paletten)
            {
                // One AddRange per palette adds all of its positions as flat rows.
                PalettenShowList
                    .AddRange(item.Positionen
                        .Select(a=> ToPaletteSelectItem(item,a)),System.Collections.Specialized.NotifyCollectionChangedAction.Add);
            }
        }
        private PaletteSelectFlatItem ToPaletteSelectItem(PalettenItem pal, PalettenPosItem pos)
        {
            // Every row is a position (Position true, no Parent) and keeps a reference to its
            // palette so submit can return it; a missing MengeBasis or Bruttogewicht becomes 0.
            var output = new PaletteSelectFlatItem
            {
                Parent = null,
                StId = pos.StID,
                VeNummer = pos.Versandeinheit.ToString(),
                PalKey = $"{pos.Versandeinheit}:{pos.Belegjahr}:{pos.StID}",
                Artikelnummer = pos.Artikelnummer,
                Bezeichnung1 = pos.Bezeichnung1,
                Menge = new MengenCalculator(pos.ArtikelItem).GetMenge(pos.MengeBasis.GetValueOrDefault(), _mengeart, false),
                Mengeneinheit = pos.Mengeneinheit, 
                Gewicht = pos.Bruttogewicht.GetValueOrDefault(),
                Freigabestatus = pal.FreigabeStatus,
                Position = true,
                PaletteItem = pal,
            };
            return output;
        }
    }
}
