/*
 * Backs a page where the user picks, types or scans an extra Lagerplatz, optionally through a
 * pallet SSCC, and hands the confirmed Lagerplatz and pallet back once the page is popped. Three
 * async commands form a chain. SelectLagerPlatzCommand opens a search list and may auto-submit.
 * SubmitLagerplatzCommand turns the typed or scanned text into LpItem and PalettenItem.
 * SetLagerplatzCommand validates LpItem and completes _taskCompletionSource with both. All three
 * use IsBusy as a re-entry guard, so a command must clear it before it calls the next one, and
 * Validate clears the selection whenever a check fails.
 */
using MvvmHelpers;
using MvvmHelpers.Commands;
using MvvmHelpers.Interfaces;
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using belnetor.Mde.Next.Builders;
using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.DataProviders;
using belnetor.Mde.Next.Resources;
using belnetor.Mde.Next.Services;
using belnetor.Mde.Next.Validators;
using Xamarin.Forms;

namespace belnetor.Mde.Next.ViewModels
{
    public class LpViewModel : MdeBaseViewModel
    {
        /// <summary>
        /// When null, Validate returns true at once, so no validator runs and neither does the
        /// builder's submit-event check.
        /// </summary>
        private readonly ValidationProcessor _validator;
        /// <summary>
        /// Supplies the MdeBelegart settings and handles the user-input and submit events for the
        /// extra Lagerplatz.
        /// </summary>
        private readonly MdeBelegBuilderBase _mdeBuilder;
        /// <summary>
        /// Passed unchanged to the builder's input and submit events.
        /// </summary>
        private readonly MdeBelegPosition _mdePos;
        private string _titleCaption1;
        private string _titleCaption2;
        private string _titleSearchField;
        private string _kurzbezeichnung;
        /// <summary>
        /// Resolved Lagerplatz that SetLagerplatzCommand returns; Validate resets it to null on any
        /// failure.
        /// </summary>
        private LagerplaetzeItem _lpItem;
        private LagerplaetzeItem _tipLagerplatz;
        private LagerplaetzeItem _pickLagerplatz;
        private string _infoText;
        private string _tipLagerplatzLabelCaption;
        private string _labelCaption1;
        private string _label1;
        private string _labelCaption2;
        private string _label2;

        public IAsyncCommand SelectLagerPlatzCommand { get; set; }
        public IAsyncCommand SetLagerplatzCommand { get; set; }
        public IAsyncCommand SubmitLagerplatzCommand { get; set; }

        public MdeBelegBuilderBase MdeBuilder => _mdeBuilder;

        public string TitleCaption1
        {
            get => _titleCaption1;
            set
            {
                _titleCaption1 = value;
                OnPropertyChanged("TitleCaption1");
            }
        }

        public string TitleCaption2
        {
            get => _titleCaption2;
            set
            {
                _titleCaption2 = value;
                OnPropertyChanged("TitleCaption2");
            }
        }

        public string TitleSearchField
        {
            get => _titleSearchField;
            set
            {
                _titleSearchField = value;
                OnPropertyChanged("TitleSearchField");
            }
        }

        public string Kurzbezeichnung
        {
            get => _kurzbezeichnung;
            set
            {
                _kurzbezeichnung = value;
                OnPropertyChanged("Kurzbezeichnung");
            }
        }

        /// <summary>
        /// Setting LpItem also overwrites the entry text with the item's Kurzbezeichnung, or with
        /// null for a null item, so the field mirrors the resolved result after every search.
        /// </summary>
        public LagerplaetzeItem LpItem
        {
            get => _lpItem;
            set
            {
                _lpItem = value;
                Kurzbezeichnung = _lpItem?.Kurzbezeichnung;
                OnPropertyChanged("LpItem");
            }
        }

        public LagerplaetzeItem TipLagerplatz
        {
            get => _tipLagerplatz;
            set
            {
                _tipLagerplatz = value;
                OnPropertyChanged("TipLagerplatz");
                OnPropertyChanged("TipLagerplatzBezeichnung");

                // LabelCaption1 is copied once, when this setter runs, so a
                // TipLagerplatzLabelCaption set later does not reach LabelCaption1 until
                // TipLagerplatz is assigned again.
                LabelCaption1 = TipLagerplatzLabelCaption;
                Label1 = TipLagerplatzBezeichnung;
            }
        }

        public LagerplaetzeItem PickLagerplatz
        {
            get => _pickLagerplatz;
            set
            {
                _pickLagerplatz = value;
                OnPropertyChanged("PickLagerplatz");
                OnPropertyChanged("PickLagerplatzBezeichnung");

                // Unlike the tip caption, the pick caption has no override and always comes from
                // AppResources.
                LabelCaption2 = AppResources.CaptionPickLagerplatz;
                Label2 = PickLagerplatzBezeichnung;
            }
        }

        /// <summary>
        /// Holds the pallet only when LpItem came from an SSCC scan; every plain Lagerplatz search
        /// resets it to null.
        /// </summary>
        public PalettenItem PalettenItem { get; set; }

        /// <summary>
        /// The setter ignores its value and only raises the notification; InfoText's setter raises
        /// it as well.
        /// </summary>
        public bool InfoTextVisible
        {
            get => !string.IsNullOrWhiteSpace(InfoText);
            set => OnPropertyChanged("InfoTextVisible");
        }

        public string InfoText
        {
            get => _infoText;
            set
            {
                _infoText = value;
                OnPropertyChanged("InfoText");
                OnPropertyChanged("InfoTextVisible");
            }
        }

        public string TipLagerplatzLabelCaption
        {
            get
            {
                // An empty or whitespace caption falls back to CaptionHauptLagerplatz.
                return !string.IsNullOrWhiteSpace(_tipLagerplatzLabelCaption)
                    ? _tipLagerplatzLabelCaption
                    : AppResources.CaptionHauptLagerplatz;
            }
            set
            {
                _tipLagerplatzLabelCaption = value;
                OnPropertyChanged("TipLagerplatzLabelCaption");
            }
        }

        public string TipLagerplatzBezeichnung
        {
            // Derived from _tipLagerplatz; the setter stores nothing and only raises the
            // notification.
            get => _tipLagerplatz?.Kurzbezeichnung;
            set => OnPropertyChanged("TipLagerplatzBezeichnung");
        }

        public bool TipLagerplatzVisible
        {
            get => !string.IsNullOrWhiteSpace(TipLagerplatzBezeichnung);
            set => OnPropertyChanged("TipLagerplatzVisible");
        }

        public string PickLagerplatzBezeichnung
        {
            get => _pickLagerplatz?.Kurzbezeichnung;
            set => OnPropertyChanged("PickLagerplatzBezeichnung");
        }

        public bool PickLagerplatzVisible
        {
            get => !string.IsNullOrWhiteSpace(PickLagerplatzBezeichnung);
            set => OnPropertyChanged("PickLagerplatzVisible");
        }

        public string LabelCaption1
        {
            get => _labelCaption1;
            set
            {
                _labelCaption1 = value;
                OnPropertyChanged("LabelCaption1");
            }
        }

        public string Label1
        {
            get => _label1;
            set
            {
                _label1 = value;
                OnPropertyChanged("Label1");
            }
        }

        public string LabelCaption2
        {
            get => _labelCaption2;
            set
            {
                _labelCaption2 = value;
                OnPropertyChanged("LabelCaption2");
            }
        }

        public string Label2
        {
            get => _label2;
            set
            {
                _label2 = value;
                OnPropertyChanged("Label2");
            }
        }

        /// <summary>
        /// Leaves the builder, position and validator null and creates no commands.
        /// </summary>
        public LpViewModel()
        {
        }

        public LpViewModel(INavigation navigation, MdeBelegBuilderBase mdeBuilder, MdeBelegPosition mdePos, ValidationProcessor validator)
        {
            Navigation = navigation;

            _validator = validator;
            _mdeBuilder = mdeBuilder;
            _mdePos = mdePos;

            SelectLagerPlatzCommand = new AsyncCommand(async () =>
            {
                if (IsBusy) return;
                IsBusy = true;
                try
                {
                    // The picked item replaces LpItem, and any pallet is dropped because a listed
                    // Lagerplatz is not tied to a scanned pallet.
                    var result = await new LagerplatzDataProvider(Navigation).SearchAsync(1, 1000, null, true);
                    LpItem = result;
                    PalettenItem = null;
                    // Runs while IsBusy is still true; EmpfaengerAutoBestaetigen clears the flag
                    // first so the submit command's guard does not skip.
                    await EmpfaengerAutoBestaetigen();
                }
                catch (Exception e)
                {
                    ShowError(e.Message);
                }
                finally
                {
                    IsBusy = false;
                }
            });

            SetLagerplatzCommand = new AsyncCommand(async () =>
            {
                // IsBusy is set only after the stale-result check, so the submit call below is not
                // blocked by this command's own flag.
                if (IsBusy) return;
                try
                {
                    //Fix für den Fall, dass eine ungültige Eingabe im Textfeld steht aber das alte Ergebnis noch vorhanden ist
                    //  (LpItem enthält noch etwas anderes als die Suche im Eingabefeld)
                    if (LpItem != null && !string.IsNullOrWhiteSpace(Kurzbezeichnung) && LpItem.Kurzbezeichnung != Kurzbezeichnung)
                    {
                        // Re-resolves the typed text through the submit command, which calls this
                        // command again with matching values. Example: LpItem holds "A-01" but the
                        // field says "A-02"; the search for "A-02" sets LpItem and also resets the
                        // text to the result's Kurzbezeichnung. The return keeps this pass from
                        // validating the old item.
                        if (SubmitLagerplatzCommand != null)
                            await SubmitLagerplatzCommand.ExecuteAsync();

                        return;
                    }


                    IsBusy = true;

                    if (LpItem == null)
                    {
                        ShowError(AppResources.LagerplatzNotInitialized);
                        SetFocus("Kurzbezeichnung");
                        return;
                    }

                    // Validate has already cleared LpItem and the text when it returns false, so
                    // only the focus is set here.
                    if (!await Validate())
                    {
                        SetFocus("Kurzbezeichnung");
                        return;
                    }

                    // The page is popped before the result is set, so the awaiting caller
                    // continues only after the page is gone.
                    await Navigation.PopAsync();

                    _taskCompletionSource.SetResult(new Tuple<LagerplaetzeItem, PalettenItem>(LpItem, PalettenItem));
                }
                catch (Exception e)
                {
                    ShowError(e.Message);
                }
                finally
                {
                    IsBusy = false;
                }
            });

            SubmitLagerplatzCommand = new AsyncCommand(async () =>
            {
                if (IsBusy) return;
                IsBusy = true;
                try
                {

                    // The builder may translate the raw input; when it returns a LagerPlatzID,
                    // that ID replaces the text before barcode parsing.
                    var response = await _mdeBuilder.ProcessUserInputEvent(BelegartenUserInputEvents.UserInputExtraLagerplatz, Kurzbezeichnung, _mdePos);

                    if (response != null)
                    {
                        if (response.LagerPlatzID != null)
                            Kurzbezeichnung = response.LagerPlatzID.ToString();
                    }

                    // Parses the possibly replaced text as a LagerplatzExtra scan for the current
                    // Belegart; the keys of the result choose the pallet path or the search path.
                    var barcodeResult = await ScannerInputService.Parse(ScanField.LagerplatzExtra, Kurzbezeichnung, _mdeBuilder.MdeBelegart);

                    // The pallet path needs both an SSCC key and ExtraLpScannenAktiv on the
                    // Belegart; otherwise even an SSCC scan falls through to a text search.
                    if (barcodeResult.ContainsKey("SSCC") && mdeBuilder.MdeBelegart.GetProperty<bool>(BelegartProperties.ExtraLpScannenAktiv))
                    {
                        var veNummer = barcodeResult["SSCC"];
                        // A non-numeric SSCC ends the command here: LpItem stays unchanged and
                        // SetLagerplatzCommand is not called.
                        if (!long.TryParse(veNummer, out var nve))
                            return;

                        var pal = await new PalettenDataProvider(Navigation).Get(nve) as PalettenItem;
                        if (pal == null)
                        {
                            ShowError(string.Format(AppResources.ErrorArtikelEanNveFailedToInit, nve));
                            Kurzbezeichnung = null;
                            return;
                        }

                        // The Lagerplatz comes from the pallet, and the pallet is kept so that
                        // Validate uses its Versandeinheit as the submit-event input.
                        LpItem = pal.LagerPlatz;
                        PalettenItem = pal;
                    }
                    else
                    {
                        // A NatoStockNumber key, when present, replaces the raw input as the
                        // search text.
                        var kurzbezeichnung = barcodeResult.ContainsKey("NatoStockNumber")
                            ? barcodeResult["NatoStockNumber"]
                            : Kurzbezeichnung;

                        var result = await new LagerplatzDataProvider(Navigation).SearchAsync(0, 0, kurzbezeichnung, false);
                        // A null result clears LpItem, which SetLagerplatzCommand then reports as
                        // LagerplatzNotInitialized.
                        LpItem = result;
                        PalettenItem = null;
                    }

                    // Cleared before chaining because SetLagerplatzCommand returns at once while
                    // IsBusy is true; the finally block clears it again afterwards.
                    IsBusy = false;

                    await SetLagerplatzCommand.ExecuteAsync();
                }
                catch (Exception e)
                {
                    ShowError(e.Message);
                }
                finally
                {
                    IsBusy = false;
                }
            });
        }

        // Wraps ValidationProcessor with lots of stunts performed, since that class is still a bit cumbersome to use
        private async Task<bool> Validate()
        {
            if (_validator == null)
                return true;

            var activeValidator = new ActiveLagerplatzValidator();
            var zielValidator = new ZielLagerPlatzValidator();
            var verboteneZielLagerortValidator = new VerboteneZielLagerortValidator();
            var verboteneLagerortValidator = new VerboteneLagerortValidator();

            var lps = new List<LagerplaetzeItem>();

            // The tip and pick Lagerplätze, when set, form the list that the target validator
            // checks LpItem against.
            if (TipLagerplatz != null)
                lps.Add(TipLagerplatz);
            if (PickLagerplatz != null)
                lps.Add(PickLagerplatz);

            // The forbidden-Lagerort validator is taken out of the processor for this run and put
            // back afterwards, so the processor's own Validate(LpItem) runs without it.
            var verboteneLagerortValidatorExists = _validator.ValidatorExists<LagerplaetzeItem>(verboteneLagerortValidator);
            if (verboteneLagerortValidatorExists)
                _validator.RemoveValidator<LagerplaetzeItem>(verboteneLagerortValidator);

            // The checks short-circuit, so each later one runs only when all earlier ones passed.
            bool notok = !await _validator.Validate(LpItem)
                || !await _validator.ProcessToastStatus(zielValidator.ValidateAsync(_mdeBuilder, Tuple.Create<IEnumerable<LagerplaetzeItem>, LagerplaetzeItem>(lps, LpItem)))
                || !await _validator.ProcessToastStatus(verboteneZielLagerortValidator.ValidateAsync(_mdeBuilder, LpItem))
                || !await _validator.ProcessToastStatus(activeValidator.ValidateAsync(_mdeBuilder, LpItem))
            ;

            if (verboteneLagerortValidatorExists)
                _validator.AddValidator<LagerplaetzeItem>(verboteneLagerortValidator);

            // Example: after an SSCC scan the input is the pallet's Versandeinheit; after a plain
            // search it is the PlatzID.
            var input = PalettenItem != null ? PalettenItem.Versandeinheit.ToString() : LpItem.PlatzID.ToString();

            // The builder's submit-event veto is asked only when every validator above passed.
            if (!notok && !(await _mdeBuilder.ValidateEvent(BelegartenSubmitEvents.SubmitExtraLagerplatz, input, _mdePos)))
                notok = true;

            if (notok)
            {
                // Clearing both means a second SetLagerplatzCommand reports
                // LagerplatzNotInitialized until a new search succeeds.
                LpItem = null;
                Kurzbezeichnung = null;
                SetFocus?.Invoke(null);

                return false;
            }

            return true;
        }

        // Methode zum automatisch Bestätigen des Empfängers/ExtraLPs. Im Falle des Empfängers wird nach Auswahl aus der Lieferantenliste der Empfänger bestätigt, 
        // stattdessen kann auch eine automatische Bestätigung stattfinden.
        private async Task<bool> EmpfaengerAutoBestaetigen()
        {
            try
            {
                // Without auto-confirmation on the Belegart, or without a selected item, the user
                // has to confirm by hand.
                if (!_mdeBuilder.MdeBelegart.IstEmpfaengerAutoBestaetigenBool)
                    return false;

                if (LpItem == null)
                    return false;

                // Releases the busy flag held by SelectLagerPlatzCommand; without this the submit
                // command's IsBusy guard would return at once.
                IsBusy = false;

                if (SubmitLagerplatzCommand != null)
                    await SubmitLagerplatzCommand.ExecuteAsync();

                return true;
            }

            catch (Exception e)
            {
                // Errors here appear as a direct alert rather than through ShowError, and the
                // caller ignores the returned false.
                await Application.Current.MainPage.DisplayAlert("Fehler", e.Message, "OK");
                return false;
            }
        }
    }
}
