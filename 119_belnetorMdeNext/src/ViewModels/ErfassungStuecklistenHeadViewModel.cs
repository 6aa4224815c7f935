/*
 * Drives a data-entry screen that fills one article position of a document held by MdeBuilder: a
 * storage location (Lagerplatz), an article and a quantity. The constructor wires the commands and
 * picks the position to edit. Typed or scanned location text goes through HandleLagerPlatzInput
 * into SetLagerplatz. Article input goes through HandleArtikelInput, which may resolve a pallet
 * via HandleNveInput and UserSelectPalette, then calls SetArtikel; SetArtikel replaces
 * MdeBelegPosition, assigns a default location and suggests a quantity. Quantity text is validated
 * and converted in SubmitMengeInput. The visibility and caption properties are computed on read,
 * so each step raises their change notifications by name after it changes the shared position.
 */
using System;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Input;
using belnetor.Extensions.Data;
using belnetor.Extensions.Data.FromSage;
using belnetor.Mde.Next.Builders;
using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.DataProviders;
using belnetor.Mde.Next.Resources;
using belnetor.Mde.Next.Services;
using belnetor.Mde.Next.Validators;
using belnetor.Mde.Next.Views;
using MvvmHelpers.Commands;
using Xamarin.Forms;

namespace belnetor.Mde.Next.ViewModels
{
    /// <summary>
    /// Uses members inherited from MdeBaseViewModel, such as Navigation, IsBusy, ShowError,
    /// SetFocus, ChangeBarBackgroundColor and GetWaageInput.
    /// </summary>
    public class ErfassungStuecklistenHeadViewModel : MdeBaseViewModel
    {
        #region caption + images private variables
        private string _titleCaption1;
        private string _titleCaption2;
        private string _buttonCaption;
        #endregion

        #region caption + images public commands

        public ICommand SelectLagerPlatzCommand { get; set; }
        public ICommand SubmitLagerPlatzCommand { get; set; }

        public ICommand SelectArtikelCommand { get; set; }
        public ICommand SubmitArtikelCommand { get; set; }
        public ICommand HandleMengeInputCommand { get; set; }


        public ICommand SubmitCommand { get; set; }

        #endregion

        #region caption + images getter/setter

        public string TitleCaption1
        {
            get { return _titleCaption1; }
            set
            {
                _titleCaption1 = value;
                OnPropertyChanged("TitleCaption1");
            }
        }
        public string TitleCaption2
        {
            get { return _titleCaption2; }
            set
            {
                _titleCaption2 = value;
                OnPropertyChanged("TitleCaption2");
            }
        }
        /// <summary>
        /// True only when TitleCaption2 holds non-whitespace text. It is computed on every read.
        /// </summary>
        public bool TitleCaption2Visible => !string.IsNullOrWhiteSpace(TitleCaption2);

        public string ButtonCaption
        {
            get { return _buttonCaption; }
            set
            {
                _buttonCaption = value;
                OnPropertyChanged("ButtonCaption");
            }
        }
        #endregion

        MdeBelegPosition _mdePos;
        /// <summary>
        /// Every location, article and quantity step reads and changes the position held here.
        /// SetArtikel swaps in a new instance, and the constructor may too.
        /// </summary>
        public MdeBelegPosition MdeBelegPosition
        {
            get { return _mdePos; }
            set
            {
                _mdePos = value;

                // Both null-conditionals let a null position or one without a target (Soll)
                // position pass null, which resets the bar colour.
                string htmlColor = _mdePos?.SollBelegPosition?.FarbeIdHex;
                ChangeBarBackgroundColor(htmlColor);

                OnPropertyChanged("MdeBelegPosition");
                // MengeBezeichnung is derived from the position's Mengeneinheit, so it must be
                // re-read when the position changes. The visibility properties are not raised
                // here, so callers raise them after changing the position.
                OnPropertyChanged("Menge");
                OnPropertyChanged("MengeBezeichnung");
            }
        }

        /// <summary>
        /// Set once in the constructor. While true, the serial-number and batch fields stay hidden
        /// unless the matching force flag was passed.
        /// </summary>
        readonly bool _initialRequest;

        string _kurzbezeichnung;
        public string Kurzbezeichnung
        {
            get { return _kurzbezeichnung; }
            set
            {
                _kurzbezeichnung = value;
                OnPropertyChanged("Kurzbezeichnung");
            }
        }

        string _kurzbezeichnungScanned;
        public string KurzbezeichnungScanned
        {
            get
            {
                return _kurzbezeichnungScanned;
            }
            set
            {
                _kurzbezeichnungScanned = value;
                OnPropertyChanged("KurzbezeichnungScanned");
            }
        }

        string _artikelnummer;
        public string Artikelnummer
        {
            get { return _artikelnummer; }
            set
            {
                _artikelnummer = value;
                OnPropertyChanged("Artikelnummer");
            }
        }
        /// <summary>
        /// Becomes read-only as soon as the position carries an article. The setter ignores its
        /// value and only raises the change notification, so assigning it triggers a refresh.
        /// </summary>
        public bool ArtikelnummerReadonly
        {
            get => MdeBelegPosition?.ArtikelItem != null;
            set
            {
                OnPropertyChanged("ArtikelnummerReadonly");
            }
        }

        string _artikelnummerScanned;
        public string ArtikelnummerScanned
        {
            get { return _artikelnummerScanned; }
            set
            {
                _artikelnummerScanned = value;
                OnPropertyChanged("ArtikelnummerScanned");
            }
        }

        ArtikelMengenart _mengenart;
        public ArtikelMengenart Mengenart
        {
            get { return _mengenart; }
            set
            {
                _mengenart = value;
                OnPropertyChanged("Mengenart");
            }
        }

        public MdeBelegBuilderBase MdeBuilder { get; private set; }
        /// <summary>
        /// Shows the variant text only when the article has a non-blank Variante. Otherwise it is
        /// null, which makes AuspraegungTextShownVisible false.
        /// </summary>
        public string AuspraegungTextShown => !string.IsNullOrWhiteSpace(MdeBelegPosition?.ArtikelItem?.Variante) ? MdeBelegPosition?.AuspraegungText : null;
        public bool AuspraegungTextShownVisible => !string.IsNullOrWhiteSpace(AuspraegungTextShown);
        public bool Bezeichnung2Visible => !string.IsNullOrWhiteSpace(MdeBelegPosition?.Bezeichnung2);
        public bool Bezeichnung3Visible => !string.IsNullOrWhiteSpace(MdeBelegPosition?.Bezeichnung3);
        public bool Bezeichnung4Visible => !string.IsNullOrWhiteSpace(MdeBelegPosition?.Bezeichnung4);

        string _menge;
        public string Menge
        {
            get { return _menge; }
            set
            {
                _menge = value;
                OnPropertyChanged("Menge");
            }

        }

        private bool _forceShowCharge;
        string _chargenummer;
        public string Chargenummer
        {
            get { return _chargenummer; }
            set
            {
                _chargenummer = value;
                OnPropertyChanged("Chargenummer");
            }
        }

        private bool _forceShowSeriennummer;
        /// <summary>
        /// Re-entrancy guards for HandleLagerPlatzInput and HandleArtikelInput. A second call that
        /// arrives while one is still awaiting returns at once.
        /// </summary>
        bool _inLpInput = false;
        bool _inartikelInput = false;
        string _seriennummer;
        public string Seriennummer
        {
            get { return _seriennummer; }
            set
            {
                _seriennummer = value;
                OnPropertyChanged("Seriennummer");
            }
        }
        /// <summary>
        /// Visible only if all of these hold: a position with an article exists, Nachweispflicht is
        /// non-zero, the article's user field USER_SeriennummerManuelleEingabe is true, and the
        /// initial-request suppression is not active. For example, with initialRequest true and
        /// force flag false, the field stays hidden even for an article that needs serial numbers.
        /// </summary>
        public bool SeriennummerVisible
        {
            get
            {
                if (MdeBelegPosition == null)
                    return false;
                if (MdeBelegPosition.ArtikelItem == null)
                    return false;

                if (MdeBelegPosition.ArtikelItem.Nachweispflicht == 0)
                    return false;

                if (MdeBelegPosition.ArtikelItem.UserDefinedFields["USER_SeriennummerManuelleEingabe"].GetValue<bool>() != true)
                    return false;

                if (_initialRequest && !_forceShowSeriennummer)
                    return false;

                return true;
            }
            set
            {
                OnPropertyChanged("SeriennummerVisible");
            }
        }

        /// <summary>
        /// Same chain as SeriennummerVisible, using Chargenpflicht,
        /// USER_ChargennummerManuelleEingabe and the batch force flag.
        /// </summary>
        public bool ChargenummerVisible
        {
            get
            {
                if (MdeBelegPosition == null)
                    return false;
                if (MdeBelegPosition.ArtikelItem == null)
                    return false;

                if (MdeBelegPosition.ArtikelItem.Chargenpflicht == 0)
                    return false;

                if (MdeBelegPosition.ArtikelItem.UserDefinedFields["USER_ChargennummerManuelleEingabe"].GetValue<bool>() != true)
                    return false;

                if (_initialRequest && !_forceShowCharge)
                    return false;

                return true;
            }
            set
            {
                OnPropertyChanged("ChargenummerVisible");
            }
        }

        DateTime? _mhd;
        public DateTime? Verfallsdatum
        {
            get { return _mhd; }
            set
            {
                _mhd = value;
                OnPropertyChanged("Verfallsdatum");
            }
        }
        public bool VerfallsdatumVisible
        {
            get
            {
                // Either visibility being true already proves that MdeBelegPosition and its
                // ArtikelItem are non-null. That is what makes the dereference on the next check
                // possible.
                if (ChargenummerVisible == false && SeriennummerVisible == false)
                    return false;

                if (MdeBelegPosition.ArtikelItem.UserDefinedFields["USER_SeriennummerMHDManuelleEingabe"].GetValue<bool>() != true)
                    return false;

                return true;
            }
            set
            {
                OnPropertyChanged("VerfallsdatumVisible");
            }
        }

        string _mengeScanned;
        public string MengeScanned
        {
            get { return _mengeScanned; }
            set
            {
                _mengeScanned = value;
                OnPropertyChanged("MengeScanned");
            }
        }

        /// <summary>
        /// Möglicher Anzeigetext von Mengeneinheit.
        /// Bsp. "Maximalmenge (kg)"
        /// </summary>
        public string MengeBezeichnung
        {
            get
            {
                // With Mengeneinheit "kg" this yields CaptionMenge + " (kg)". A null or empty unit
                // yields CaptionMenge alone.
                return string.IsNullOrEmpty(MdeBelegPosition?.Mengeneinheit) ? AppResources.CaptionMenge : AppResources.CaptionMenge + " (" + MdeBelegPosition?.Mengeneinheit + ")";
            }
            set
            {
                OnPropertyChanged("MengeBezeichnung");
            }
        }

        /// <summary>
        /// The command lambdas only read fields when they run, so the assignments at the end of the
        /// constructor are in place before any command can execute.
        /// </summary>
        public ErfassungStuecklistenHeadViewModel(INavigation navigation, MdeBelegBuilderBase mdeBelegBuilder, MdeBelegPosition mdePos, bool initialRequest, bool forceShowCharge, bool forceShowSeriennumer)
        {
            // Commands
            Navigation = navigation;
            // Browse-style location lookup based on the current Kurzbezeichnung text. Its
            // arguments differ from the typed-input path, which passes 0, 0 and false. The chosen
            // location is applied with fromArtikel false, so it is always validated.
            SelectLagerPlatzCommand = new AsyncCommand(async () =>
            {
                try
                {
                    ChangeBarBackgroundColor(null);
                    var lp = await new LagerplatzDataProvider(Navigation).SearchAsync(1, 1000, Kurzbezeichnung, true);

                    await SetLagerplatz(MdeBelegPosition, lp, false);

                    #region mengenvorschlag
                    // A quantity is suggested only once an article is known. The lifted comparison
                    // MengeBasis >= 0 is false when the suggestion is null. The base quantity is
                    // converted to the position's unit through MengenCalculator, using the default
                    // MengeArt when none is set.
                    if (MdeBelegPosition.ArtikelItem != null)
                    {
                        var mdebelPos = await MengenVorschlagHandlerPps.SuggestMenge(MdeBuilder, MdeBelegPosition);
                        if (mdebelPos?.MengeBasis >= 0)
                        {
                            // oberfläche update
                            Menge = MdeBelegPosition.MengenCalculator.GetMenge(mdebelPos.MengeBasis, MdeBelegPosition.MengeArt.GetValueOrDefault()).ToString();
                        }
                    }
                    #endregion
                }
                catch (Exception ex)
                {
                    ShowError(ex.Message);
                }
            });

            SubmitLagerPlatzCommand = new AsyncCommand(HandleLagerPlatzInput);

            SubmitArtikelCommand = new AsyncCommand(async () =>
            {
                try
                {
                    // Blank article text is ignored without an error message.
                    if (string.IsNullOrWhiteSpace(Artikelnummer) == false)
                        await HandleArtikelInput();

                }
                catch (Exception ex) { ShowError(ex.Message); }
            });

            HandleMengeInputCommand = new AsyncCommand(SubmitMengeInput);

            SelectArtikelCommand = new AsyncCommand(async () =>
            {
                // IsBusy blocks overlapping lookups, for example from a double tap. It is reset in
                // finally even when the lookup throws.
                if (IsBusy)
                    return;
                IsBusy = true;
                try
                {
                    ChangeBarBackgroundColor(null);

                    var artikel = await new ArtikelDataProvider(navigation)
                    {
                        Title = AppResources.CaptionSelectArtikel,
                        Title2 = !string.IsNullOrWhiteSpace(TitleCaption2) ? TitleCaption2 : SettingsService.GetTranslation(mdeBelegBuilder.MdeBelegart.Bezeichnung)
                    }.LookupAsync(0, 0, Artikelnummer, true, false);

                    if (artikel != null)
                    {
                        // The chosen article and variant are joined as
                        // "Artikelnummer:AuspraegungID", for example "4711:3". This text is then
                        // run through HandleArtikelInput, so a picked article takes the same
                        // validation path as a typed one.
                        Artikelnummer = $"{artikel.Item1.Artikelnummer}:{artikel.Item2.AuspraegungID}";
                        await HandleArtikelInput();
                    }
                }
                catch (Exception ex)
                {
                    ShowError(ex.Message);
                }
                finally
                {
                    IsBusy = false;
                }
            });

            // Only closes the page. Whatever was entered is already stored on MdeBelegPosition.
            SubmitCommand = new AsyncCommand(async () =>
            {
                await Navigation.PopAsync();
            });

            _initialRequest = initialRequest;
            _forceShowCharge = forceShowCharge;
            _forceShowSeriennummer = forceShowSeriennumer;
            Mengenart = mdeBelegBuilder.Mengenart;
            // MdeBuilder must be assigned before the next line, which reads MdeBuilder.MdeBeleg
            // for a new position.
            MdeBuilder = mdeBelegBuilder;
            // Without a passed position, a fresh article position is created with only Parent and
            // PosType set.
            MdeBelegPosition = mdePos ?? new MdeBelegPosition() { Parent = MdeBuilder.MdeBeleg, PosType = MdePositionsType.Artikel };

            // On a follow-up request, the position passed in is replaced by the document's last
            // article position. This expects such a position to exist. The quantity is shown with
            // MengeNKS decimals in the current culture: Menge 2.5 with MengeNKS 3 gives "2.500" in
            // en-US.
            if (initialRequest == false)
            {
                MdeBelegPosition = MdeBuilder.MdeBeleg.Positionen.LastOrDefault(x => x.PosType == MdePositionsType.Artikel);
                Artikelnummer = MdeBelegPosition.Artikelnummer;
                Menge = (MdeBelegPosition.Menge ?? 0).ToString($"N{MdeBelegPosition.MengeNKS ?? 0}") ?? "";

                OnPropertyChanged("MdeBelegPosition");
                OnPropertyChanged("Artikelnummer");
                OnPropertyChanged("Menge");

                // These flags only compute on read, so they are raised explicitly once the
                // position is known.
                OnPropertyChanged("ChargenummerVisible");
                OnPropertyChanged("SeriennummerVisible");
                OnPropertyChanged("VerfallsdatumVisible");
            }
        }

        /// <summary>
        /// Applies a location to mdePos only after validation. Any failure clears the location text
        /// and refocuses, and does not change mdePos.Lagerplatz. A null location is a no-op.
        /// </summary>
        public async Task SetLagerplatz(MdeBelegPosition mdePos, LagerplaetzeItem lp, bool fromArtikel)
        {
            if (lp == null)
                return;

            bool ignore = false;
            // The location counts as already applied when it matches the current location, or, for
            // a document type with Bestandswirkung 0, the origin location.
            if (mdePos.Lagerplatz != null && mdePos.Lagerplatz.PlatzID == lp.PlatzID)
                ignore = true;

            if (MdeBuilder.MdeBelegart.Bestandswirkung == 0 && mdePos.HerkunftLagerplatz != null && mdePos.HerkunftLagerplatz.PlatzID == lp.PlatzID)
                ignore = true;

            Kurzbezeichnung = mdePos.Lagerplatz?.Kurzbezeichnung;
            // Calls from SetArtikel skip an already-applied location. Manual entry (fromArtikel
            // false) re-runs the validation even when the location is unchanged.
            if (ignore & fromArtikel)
                return;

            // For Bestandswirkung 0 the origin location is set before validation, so it stays set
            // even if the checks below reject the location.
            if (MdeBuilder.MdeBelegart.Bestandswirkung == 0)
                mdePos.SetHerkunftLagerplatz(lp);

            // The location is checked on its own first. The article-and-location pair is checked
            // only if that passes, and ArtikelItem may still be null here.
            bool invalid = !await MdeBuilder.Validator.Validate(lp);
            if (!invalid)
                invalid = !await MdeBuilder.Validator.Validate(new Tuple<ArtikelItem, LagerplaetzeItem>(MdeBelegPosition.ArtikelItem, lp));

            if (invalid)
            {
                Kurzbezeichnung = "";
                SetFocus?.Invoke(null);
                return;
            }

            // The document type's submit event gets the last say, receiving the location ID as
            // text.
            if ((await MdeBuilder.ValidateEvent(BelegartenSubmitEvents.SubmitLagerplatz, lp.PlatzID.ToString(), mdePos)) == false)
            {
                Kurzbezeichnung = "";
                SetFocus?.Invoke(null);
                return;
            }

            mdePos.SetLagerplatz(lp);
            Kurzbezeichnung = mdePos.Lagerplatz?.Kurzbezeichnung;

            if (MdeBuilder.MdeBelegart.Bestandswirkung == 0)
                mdePos.SetHerkunftLagerplatz(lp);

            SetFocus?.Invoke(null);
        }

        /// <summary>
        /// Handles typed or scanned location text. In order: it checks the position-count limit,
        /// lets the user-input event rewrite the text, parses it as a barcode, then searches and
        /// applies the location.
        /// </summary>
        async Task HandleLagerPlatzInput()
        {
            if (_inLpInput)
                return;

            _inLpInput = true;
            try
            {
                // The limit check runs before any lookup. When it fails, the input is discarded
                // and no location is searched.
                bool valid = await MdeBuilder.Validator.ProcessToastStatus(new MdeBelPosMaxAnzahlValidator().ValidateAsync(MdeBuilder, MdeBelegPosition));
                if (!valid)
                {
                    Kurzbezeichnung = null;
                    SetFocus?.Invoke(null);
                    return;
                }

                var response = await MdeBuilder.ProcessUserInputEvent(BelegartenUserInputEvents.UserInputLagerplatz, Kurzbezeichnung);
                if (response != null)
                {
                    // A shipping-unit answer is turned into "00" plus its number, for example 123
                    // becomes "00123". Otherwise a location ID answer replaces the text with that
                    // ID.
                    if (response.Versandeinheit.HasValue)
                        Kurzbezeichnung = $"00{response.Versandeinheit}";
                    else if (response.LagerPlatzID.HasValue)
                        Kurzbezeichnung = response.LagerPlatzID.ToString();
                }

                BarCodeResult barcodeResult = await ScannerInputService.Parse(ScanField.Lagerplatz, Kurzbezeichnung, MdeBuilder.MdeBelegart);
                // A NatoStockNumber found in the barcode is used as the search text instead of the
                // raw input.
                string lpInput = barcodeResult.ContainsKey("NatoStockNumber") ? barcodeResult["NatoStockNumber"] : Kurzbezeichnung;

                var lp = await new LagerplatzDataProvider(Navigation).SearchAsync(0, 0, lpInput, false);
                if (lp != null)
                {
                    await SetLagerplatz(MdeBelegPosition, lp, false);
                    #region mengenvorschlag
                    if (MdeBelegPosition.ArtikelItem != null)
                    {
                        var mdebelPos = await MengenVorschlagHandlerPps.SuggestMenge(MdeBuilder, MdeBelegPosition);
                        if (mdebelPos?.MengeBasis >= 0)
                        {
                            // oberfläche update
                            Menge = MdeBelegPosition.MengenCalculator.GetMenge(mdebelPos.MengeBasis, MdeBelegPosition.MengeArt.GetValueOrDefault()).ToString();
                        }
                    }
                    #endregion
                }
                else
                {
                    // Unknown locations report the text as typed and clear the field.
                    ShowError(string.Format(AppResources.ErrorLagerplatzFailedToInit, Kurzbezeichnung));
                    Kurzbezeichnung = "";
                }
            }
            catch (BarCodeParserException bex)
            {
                ShowError(AppResources.ErrorInvalidInput + " " + bex.Message);
            }
            catch (Exception ex)
            {
                ShowError(ex.Message ?? "");
            }
            finally
            {
                // The guard is released before the 100 ms delay, so a new input can start while
                // the refresh below is still pending.
                _inLpInput = false;
                await Task.Delay(100);
                OnPropertyChanged("MdeBelegPosition");
                SetFocus?.Invoke(null);
            }
        }

        /// <summary>
        /// Handles typed or scanned article text. It can rewrite the text through the user-input
        /// event, a GTIN or an SSCC pallet code, then looks up the article and applies it through
        /// SetArtikel. Every exit path runs the finally block, which re-raises the derived
        /// properties because SetArtikel may have swapped the position.
        /// </summary>
        async Task HandleArtikelInput()
        {
            if (_inartikelInput)
                return;

            _inartikelInput = true;
            try
            {
                bool valid = await MdeBuilder.Validator.ProcessToastStatus(new MdeBelPosMaxAnzahlValidator().ValidateAsync(MdeBuilder, MdeBelegPosition));
                if (!valid)
                {
                    Artikelnummer = null;
                    SetFocus?.Invoke(null);
                    return;
                }

                var response = await MdeBuilder.ProcessUserInputEvent(BelegartenUserInputEvents.UserInputOnlineProduktionArtikel, Artikelnummer);

                if (response != null)
                {
                    // Only a non-empty article number from the response replaces the input. A
                    // response carrying just a shipping unit leaves the text as it is.
                    if (string.IsNullOrWhiteSpace(response.Artikelnummer) == false || response.Versandeinheit.HasValue)
                    {
                        if (string.IsNullOrEmpty(response.Artikelnummer) == false)
                            Artikelnummer = response.Artikelnummer;
                    }
                }

                // barcode handling for direkt
                BarCodeResult barcodeResult = await ScannerInputService.Parse(ScanField.Artikel, ArtikelnummerScanned, MdeBuilder.MdeBelegart);
                if (barcodeResult.ContainsKey("GTIN"))
                {
                    Artikelnummer = barcodeResult["GTIN"];
                }
                else if (barcodeResult.ContainsKey("SSCC"))
                {
                    // An SSCC must parse as a long. HandleNveInput then writes the pallet's
                    // article number into Artikelnummer. A non-numeric SSCC ends processing
                    // without a message.
                    string veNummer = barcodeResult["SSCC"];
                    if (long.TryParse(veNummer, out long nve))
                    {
                        // Belegjahr 0 is passed as a value, so a missing pallet is reported by
                        // HandleNveInput as "nve:0".
                        if ((await HandleNveInput(nve, 0)) == false)
                        {
                            ShowError(string.Format(AppResources.ErrorArtikelEanNveFailedToInit, nve));
                            Artikelnummer = null;
                            return;
                        }
                    }
                    else
                        return;
                }

                // Resultlist
                var artikel = await new ArtikelDataProvider(Navigation)
                {
                    Title = AppResources.CaptionSelectArtikel,
                    Title2 = !string.IsNullOrWhiteSpace(TitleCaption2) ? TitleCaption2 : SettingsService.GetTranslation(MdeBuilder.MdeBelegart.Bezeichnung)
                }.LookupAsync(search: Artikelnummer);

                if (artikel != null)
                {
                    // The submit event can veto the found article, which clears the input.
                    if ((await MdeBuilder.ValidateEvent(BelegartenSubmitEvents.SubmitOnlineProduktionArtikel, artikel.Item1.Artikelnummer, MdeBelegPosition)) == false)
                    {
                        Artikelnummer = null;
                        return;
                    }

                    var lp = !MdeBuilder.MdeBeleg.Positionen.Any() && MdeBuilder.MdeBelegart.IstInventurBool == false ? null : MdeBelegPosition.Lagerplatz;
                    if (lp is null && MdeBelegPosition.Lagerplatz != null)
                        lp = MdeBelegPosition.Lagerplatz;

                    // SetArtikel returns false when any validator rejects the article, and the
                    // position is then left unchanged.
                    if (await SetArtikel(artikel.Item1, artikel.Item2, lp) == false)
                    {
                        Artikelnummer = null;
                        return;
                    }

                    // Called with the user-input response, which may be null. This also refreshes
                    // Bezeichnung3Visible and Bezeichnung4Visible, which SetArtikel does not
                    // raise.
                    RefreshBezeichnungByRequest(response);
                }
                else
                {
                    ShowError(string.Format(AppResources.ErrorArtikelEanNveFailedToInit, Artikelnummer));
                    Artikelnummer = null;
                }
            }
            catch (BarCodeParserException bex)
            {
                ShowError(AppResources.ErrorInvalidInput + ": " + bex.Message);
                Artikelnummer = null;
            }
            catch (Exception ex)
            {
                ShowError(AppResources.ErrorInvalidInput + ": " + ex.Message);
                Artikelnummer = null;
            }
            finally
            {
                _inartikelInput = false;
                OnPropertyChanged("MdeBelegPosition");
                OnPropertyChanged("MengeBezeichnung");
                OnPropertyChanged("ChargenummerVisible");
                OnPropertyChanged("SeriennummerVisible");
                OnPropertyChanged("VerfallsdatumVisible");
                OnPropertyChanged("ArtikelnummerReadonly");
                SetFocus?.Invoke(null);
            }
        }

        /// <summary>
        /// Resolves a pallet number to an article number and writes it into Artikelnummer. It
        /// returns false when the pallet is unknown or, after any selection, has no positions.
        /// </summary>
        async Task<bool> HandleNveInput(long nve, short? belegjahr)
        {
            short mischpaletteAufloesenModus = MdeBuilder.MdeBelegart.GetProperty<short>(10007);
            // The split-mixed-pallets behaviour is enabled when the mode read from Belegart
            // property 10007 is above 1.
            bool untieMischpaletten = mischpaletteAufloesenModus > 1;

            var pal = await new PalettenDataProvider(Navigation).Get(nve, belegjahr);
            if (pal == null)
            {
                string nveErr = belegjahr.HasValue ? $"{nve}:{belegjahr}" : nve.ToString();
                ShowError(string.Format(AppResources.ErrorArtikelEanNveFailedToInit, nveErr));
                return (false);
            }

            if (pal.ChildPaletten.Any())
            {
                // Multi-select is allowed when bit value 2 of MengenVorschlagModus is clear. For
                // example, mode 1 allows it and mode 3 does not.
                bool multiselect = (MdeBuilder.MdeBelegart.MengenVorschlagModus & 0b00000010) == 0;
                if (MdeBuilder.MdeBelegart.PalInPalWirkung == PalInPalWirkungen.Aufloesen) // 4 = AskUser
                    pal = await UserSelectPalette(pal, untieMischpaletten, mischpaletteAufloesenModus, multiSelect: multiselect);

                // Descending order on VaterPosIndex means First returns the child with the highest
                // index.
                if (MdeBuilder.MdeBelegart.PalInPalWirkung == PalInPalWirkungen.VaterpositionAufloesen) // 5 = PickFirstChild
                    pal = pal.ChildPaletten.OrderByDescending(a => a.VaterPosIndex).First();
            }

            // A mixed pallet is offered again for selection with multi-select on, and only when
            // splitting is enabled.
            if (pal.IsMischPalette & untieMischpaletten)
                pal = await UserSelectPalette(pal, untieMischpaletten, mischpaletteAufloesenModus, true);

            // An empty pallet returns false without a message of its own; the caller reports it.
            if (pal.Positionen.Any() == false)
            {
                return false;
            }

            // Takes the first position with a non-blank article number. If none has one,
            // Artikelnummer becomes null but true is still returned.
            Artikelnummer = pal.Positionen.Find(a => string.IsNullOrWhiteSpace(a.Artikelnummer) == false)?.Artikelnummer;
            return true;
        }

        /// <summary>
        /// Hier kann der User auswählen, was aus einer Versandeinheit entfernt/oder verbucht werden soll.
        /// Übersteuert mit belegart.
        /// </summary>
        /// <param name="pal"></param>
        /// <param name="untieMischpalette">Mischpalette auftrennen?</param>
        /// <param name="multiSelect">Mehr als ein Artikel auswählen?</param>
        /// <returns></returns>
        async Task<PalettenItem> UserSelectPalette(PalettenItem pal, bool untieMischpalette, short mischpaletteAufloesenModus, bool multiSelect)
        {
            // mischpaletteAufloesenModus is passed through to the selection view model unchanged.
            var childPos = new PaletteSelectViewModel(Navigation, MdeBuilder, multiSelect)
            {
                Title = untieMischpalette ? AppResources.CaptionSelectVersandeinheitArtikel : AppResources.CaptionSelectPalette,
                Subtitle = pal.CollectionKey,
                MischpaletteAufloesenModus = mischpaletteAufloesenModus
            };
            childPos.SetPalette(pal, MdeBuilder.Mengenart, untieMischpalette);

            await Navigation.PushAsync(new PaletteSelectPage(childPos));
            // Awaits ClosedTask, so this method resumes only after the pushed selection page
            // completes it.
            var res = (PalettenItem)await childPos.ClosedTask;
            if (res == null)      // wenn nichts aus der Liste ausgewählt wird. Zb. Cancel drücken.   (Main)Button+ wird nichts zurückgeliefert
                return pal;

            return res;
        }

        /// <summary>
        /// Builds a new position for the article, keeping the current target (Soll) position, and
        /// runs the validators. Only after they pass does it make that position current, then it
        /// sets a location and suggests a quantity. Returns false, without touching the current
        /// position, when any validator rejects.
        /// </summary>
        public async Task<bool> SetArtikel(ArtikelItem artItem, ArtikelVariantenItem artVariantItem, LagerplaetzeItem lagerPlatzItem)
        {
            var mdePos = await MdeBuilder.InitMdebelegPosition(artItem, artVariantItem, lagerPlatzItem, MdeBelegPosition.SollBelegPosition);

            #region Validatoren
            // validate artikel
            if ((await MdeBuilder.Validator.Validate(artItem)) == false)
                return false;

            if (!await MdeBuilder.Validator.Validate(new Tuple<ArtikelItem, ArtikelVariantenItem>(artItem, artVariantItem)))
                return false;

            // This checks the new article against the location.
            if (!await MdeBuilder.Validator.Validate(new Tuple<ArtikelItem, LagerplaetzeItem>(artItem, lagerPlatzItem)))
                return false;
            #endregion

            // A target position with a location ID loads that location if it is not loaded yet. It
            // also supplies the location when none was passed in.
            if ((mdePos.SollBelegPosition?.LagerPlatzID ?? 0) > 0)
            {
                if (mdePos.SollBelegPosition.Lagerplatz == null)
                {
                    var sollInfoLp = await new LagerplatzDataProvider(Navigation).SearchAsync(0, 0, mdePos.SollBelegPosition.LagerPlatzID.ToString());
                    if (sollInfoLp != null)
                        mdePos.SollBelegPosition.SetLagerplatz(sollInfoLp);
                }

                if (lagerPlatzItem == null)
                    lagerPlatzItem = mdePos.SollBelegPosition.Lagerplatz;
            }

            // Assigning here recolours the bar from the new target position and raises
            // MengeBezeichnung.
            MdeBelegPosition = mdePos;

            // setzt den default LP
            if (lagerPlatzItem == null)
            {
                if (artItem.PlatzID > 0)
                {
                    var artLp = await new LagerplatzDataProvider(Navigation).SearchAsync(0, 0, artItem.PlatzID.ToString());
                    if (artLp != null)
                        await SetLagerplatz(mdePos, artLp, true);
                }
            }
            else
                await SetLagerplatz(mdePos, lagerPlatzItem, true);
            #region mengenvorschlag

            var mdebelPos = await MengenVorschlagHandlerPps.SuggestMenge(MdeBuilder, MdeBelegPosition);
            if (mdebelPos?.MengeBasis >= 0)
            {
                Menge = MdeBelegPosition.MengenCalculator.GetMenge(mdebelPos.MengeBasis, MdeBelegPosition.MengeArt.GetValueOrDefault()).ToString();
            }
            #endregion
            OnPropertyChanged("MengeBezeichnung");
            // Shows the article number as stored on the new position, replacing a barcode or
            // "number:variant" text.
            Artikelnummer = MdeBelegPosition.Artikelnummer;
            OnPropertyChanged("MdeBelegPosition");
            OnPropertyChanged("AuspraegungTextShown");
            OnPropertyChanged("AuspraegungTextShownVisible");
            OnPropertyChanged("Bezeichnung2Visible");
            SetFocus?.Invoke(null);
            return true;
        }

        /// <summary>
        /// Turns the entered quantity into a base quantity on the position. Blank quantity or
        /// article text returns false silently. Exceptions are shown as errors and then fall
        /// through to return true.
        /// </summary>
        async Task<bool> SubmitMengeInput()
        {
            try
            {
                if (string.IsNullOrWhiteSpace(Menge))
                    return false;

                if (string.IsNullOrWhiteSpace(Artikelnummer))
                    return false;

                // The user-input event may replace the text with its IstMenge.
                var response = await MdeBuilder.ProcessUserInputEvent(BelegartenUserInputEvents.UserInputMenge, Menge);
                if (response != null)
                {
                    if (response.IstMenge.HasValue)
                        Menge = response.IstMenge.ToString();
                }

                // The tare is the sum of carrier weights, with null counting as 0. For example,
                // carriers of 1.5 and null give 1.5. Only when this sum is 0 does a non-zero
                // USER_Taragewicht from the article apply.
                decimal tara = MdeBelegPosition.Ladungstraeger.Sum(a => a.Gewicht ?? 0);
                if (tara == 0 && MdeBelegPosition.ArtikelItem != null && MdeBelegPosition.ArtikelItem.UserDefinedFields.Contains("USER_Taragewicht"))
                {
                    decimal? taraArt = MdeBelegPosition.ArtikelItem.UserDefinedFields["USER_Taragewicht"].GetValue<decimal>();
                    if (taraArt.GetValueOrDefault() != 0)
                        tara = taraArt.GetValueOrDefault();
                }

                // Lets scale input take over the quantity using that tare. A blank result cancels
                // the submission.
                Menge = await GetWaageInput(Menge, tara);
                if (string.IsNullOrWhiteSpace(Menge))
                {
                    SetFocus?.Invoke(null);
                    return false;
                }

                // References are reset to a single fresh one before parsing, so later failures
                // still leave that one reference in place.
                MdeBelegPosition.Referenzen.Clear();
                MdeBelegPositionReferenz posRef = new MdeBelegPositionReferenz()
                {
                    Parent = MdeBelegPosition
                };
                MdeBelegPosition.Referenzen.Add(posRef);

                decimal menge = 0;
                // The quantity is parsed as a barcode using the pattern in Belegart property
                // 10103. A barcode weight takes precedence.
                BarCodeResult barcodeResult = BarCodeParser.Parse(Menge, MdeBuilder.MdeBelegart.GetProperty<string>(10103));
                if (barcodeResult.GetGewicht.HasValue)
                    menge = barcodeResult.GetGewicht.Value;

                // Without a barcode weight, or with a weight of 0, the text is parsed in the
                // current culture. For example, "1.234,5" under de-DE gives 1234.5. Unparseable
                // text shows an error.
                if (menge == 0 && decimal.TryParse(Menge, System.Globalization.NumberStyles.Number, System.Globalization.CultureInfo.CurrentCulture, out menge) == false)
                {
                    ShowError(AppResources.ErrorInvalidInput);
                    SetFocus?.Invoke(null);
                    return false;
                }

                // A serial number limits the quantity to 1, so 2 with a serial number is rejected.
                if (string.IsNullOrWhiteSpace(Seriennummer) == false && menge > 1)
                {
                    ShowError(string.Format(AppResources.ErrorMengeIsGreaterThanMaxAllowed, "1"));
                    SetFocus?.Invoke(null);
                    return false;
                }

                MengePosition mengePos = MdeBelegPosition.ToMengePosition();
                // The entered quantity is converted to the base unit for storage. The text is then
                // redrawn from the position's stored Menge in the current culture.
                mengePos.MengeBasis = MdeBelegPosition.MengenCalculator.GetMengeBasis(menge, MdeBelegPosition.MengeArt.GetValueOrDefault());
                MdeBelegPosition.SetMenge(mengePos);
                Menge = MdeBelegPosition.Menge.GetValueOrDefault().ToString(System.Globalization.CultureInfo.CurrentCulture);
            }
            catch (BarCodeParserException bex)
            {
                ShowError($"{AppResources.ErrorInvalidInput} {bex.Message}");
            }
            catch (WaageCommandParserException wex)
            {
                ShowError(wex.Message);
            }
            catch (Exception ex)
            {
                ShowError(ex.Message);
            }

            return true;
        }

        /// <summary>
        /// Copies description fields from the event response onto the position through the helper,
        /// then raises the visibility of descriptions 2 to 4.
        /// </summary>
        void RefreshBezeichnungByRequest(MdeBelegartenEventRequest response)
        {
            MdeBelegPositionHelper.RefreshBezeichnungByRequest(response, MdeBelegPosition);

            OnPropertyChanged("Bezeichnung2Visible");
            OnPropertyChanged("Bezeichnung3Visible");
            OnPropertyChanged("Bezeichnung4Visible");
        }
    }
}
