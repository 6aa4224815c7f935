using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Threading.Tasks;
using Plugin.NFC;
using Xamarin.Essentials;
using Xamarin.Forms;
using belnetor.Extensions.Data;
using belnetor.Mde.Next.Builders;
using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.DataProviders;
using belnetor.Mde.Next.Resources;
using belnetor.Mde.Next.Services;
using belnetor.Mde.Next.Views;
using Rg.Plugins.Popup.Extensions;

namespace belnetor.Mde.Next.ViewModels;

public partial class PositionErfassungViewModel : MdeBaseViewModel
{
    #region Methods

    private async Task SubmitMengeInput(BarcodeScannPosition scannedPosition = null)
    {
        if (scannedPosition?.Menge > 0)
            Menge = scannedPosition.Menge.ToString();

        // Captures the raw text before the scale and parser rewrite Menge. The package and batch
        // prompts later receive what the user actually typed.
        var userInput = Menge;

        // Yielding once lets a second trigger, such as a scan arriving while Enter is handled,
        // reach the inSubmit check after the first call has set it. The second call then returns
        // instead of running the whole capture twice.
        await Task.Delay(1);
        if (inSubmit)
            return;

        inSubmit = true;

        try
        {
            // Deep copy that collects the scanned references and batch pulls. MdeBelegPosition is
            // changed only from the copy or helper results once a step succeeds, so a cancelled
            // prompt leaves the line as it was.
            var tmpMdeBelegPosition = MdeBelegPosition.Clone(true);

            // Nothing is captured without a load carrier number and an article. An empty quantity
            // is accepted only when a scan supplies it.
            if (string.IsNullOrWhiteSpace(VENummer) ||
                MdeBelegPosition.ArtikelItem == null ||
                scannedPosition == null && string.IsNullOrWhiteSpace(Menge))
                return;

            BarCodeResult barcodeResult = null;

            if (!string.IsNullOrEmpty(Menge))
            {
                // Tare comes from the load carriers. When they weigh nothing, the article's
                // USER_Taragewicht field is used instead, if it is present and non-zero.
                var tara = MdeBelegPosition.Ladungstraeger.Sum(a => a.Gewicht).GetValueOrDefault();

                if (tara == decimal.Zero && MdeBelegPosition.ArtikelItem != null)
                {
                    if (MdeBelegPosition.ArtikelItem.UserDefinedFields.Contains("USER_Taragewicht"))
                    {
                        decimal? taraArt = MdeBelegPosition.ArtikelItem.UserDefinedFields["USER_Taragewicht"].GetValue<decimal>();
                        if (taraArt != decimal.Zero)
                            tara = taraArt.GetValueOrDefault();
                    }
                }

                // The scale may replace the typed value with a weighed one. An empty result means
                // no usable input, so focus returns to the field.
                Menge = await GetWaageInput(Menge, tara);

                if (string.IsNullOrWhiteSpace(Menge))
                {
                    SetFocus.Invoke(null);
                    return;
                }

                // A parse failure here is expected for plain numbers, so it is swallowed and
                // barcodeResult stays null. Any other exception goes to the outer handler.
                try
                {
                    barcodeResult = BarCodeParser.Parse(Menge, MdeBuilder.MdeBelegart.GetProperty<string>(10103));
                }
                catch (BarCodeParserException) { }
                catch (Exception)
                {
                    throw;
                }

                if (scannedPosition == null)
                    scannedPosition = barcodeResult?.GetBarcodeScannPosition();

                if (scannedPosition != null)
                {
                    // A scanned article number that differs from the original input must resolve,
                    // through the article search, to this line's article. Otherwise the scan is
                    // rejected and the quantity is cleared.
                    if (!string.IsNullOrWhiteSpace(scannedPosition.Artikelnummer) &&
                        !scannedPosition.Artikelnummer.Equals(MdeBelegPosition.InitialUserInput,
                            StringComparison.OrdinalIgnoreCase))
                    {
                        var showError = false;
                        var artikelSrv = new ArtikelService(Navigation);
                        var res =
                            await artikelSrv.SearchAsync(0, 0, search: scannedPosition.Artikelnummer);
                        if (res == null || res.Items == null ||
                            !res.Items.Any(a => a.Artikelnummer == MdeBelegPosition.Artikelnummer))
                            showError = true;

                        if (showError)
                        {
                            ShowError(AppResources.ArtikelNotEqualExpected);
                            Menge = null;
                            SetFocus.Invoke(null);
                            return;
                        }
                    }

                    // Keeps the first pallet of the old references and re-attaches it to the new
                    // scan reference. This way clearing the references does not lose the pallet
                    // assignment.
                    var palette = tmpMdeBelegPosition.Referenzen.SelectMany(x => x.Paletten)
                        .FirstOrDefault()
                        ?.Clone();

                    tmpMdeBelegPosition.Referenzen.Clear();

                    var meItem = MengeneinheitenData.Get(SettingsService.LocalConnection, null, MdeBelegPosition.Mengeneinheit);

                    var basisMeItem = MengeneinheitenData.Get(SettingsService.LocalConnection, null, MdeBelegPosition.MengeBasiseinheit);

                    var tmpPosRef = scannedPosition.ToMdeBelegPositionReference(tmpMdeBelegPosition, meItem, basisMeItem);
                    if (palette != null)
                        tmpPosRef.Paletten.Add(palette);

                    tmpMdeBelegPosition.Referenzen.Add(tmpPosRef);
                    tmpMdeBelegPosition.Menge = tmpPosRef.Menge;
                    tmpMdeBelegPosition.MengeBasis = tmpPosRef.MengeBasis;

                    Menge = tmpMdeBelegPosition.Menge.ToString();
                }
            }

            if (string.IsNullOrWhiteSpace(Menge))
            {
                SetFocus.Invoke(null);
                return;
            }

            var response = await MdeBuilder.ProcessUserInputEvent(BelegartenUserInputEvents.UserInputMenge, Menge);

            if (response != null)
            {
                // A builder event can rewrite the input. The earlier barcode result then no longer
                // matches Menge and is discarded, so it is parsed again below.
                if (!string.IsNullOrWhiteSpace(response.Input))
                {
                    Menge = response.Input;
                    barcodeResult = null;
                }

                if (response.IstMenge != null)
                    Menge = response.IstMenge.ToString();
            }

            var resHelper = new ReservierungHepler(MdeBuilder, tmpMdeBelegPosition);
            await resHelper.Init();
            var posRef = MdeBelegPosition.Referenzen[0].Clone();
            posRef.Parent = MdeBelegPosition;

            decimal menge = 0;

            // Parsed again only when no result survives. Here a parse failure is not swallowed and
            // ends in the BarCodeParserException handler.
            barcodeResult ??= BarCodeParser.Parse(Menge, MdeBuilder.MdeBelegart.GetProperty<string>(10103));

            // A weight in the barcode takes priority. Otherwise Menge is read as a number in the
            // current culture; for example "1,5" is 1.5 in German settings, and a failed parse
            // leaves 0.
            if (barcodeResult.GetGewicht.HasValue)
                menge = barcodeResult.GetGewicht.GetValueOrDefault();

            if (menge == 0)
                decimal.TryParse(Menge,
                        System.Globalization.NumberStyles.Number,
                        System.Globalization.CultureInfo.CurrentCulture,
                        out menge);

            var chBests = await new ChargenHelper().GetChargenBestand4MdeBelegPosition(MdeBuilder, tmpMdeBelegPosition, menge);

            var colliHelper = new ColliHelper(Navigation, MdeBuilder, tmpMdeBelegPosition, posRef, chBests);
            // A non-null reference means the package dialog captured the quantity. It replaces the
            // line's references wholesale after validation.
            var referenz = await colliHelper.RequestCollies(userInput);
            if (referenz != null)
            {
                decimal? erfsstMenge = referenz.Menge;

                if (!await ValidateMenge(erfsstMenge))
                {
                    SetFocus.Invoke(null);
                    return;
                }

                MdeBelegPosition.MengeBasis = referenz.MengeBasis;
                MdeBelegPosition.Menge = erfsstMenge;
                MdeBelegPosition.Referenzen.Clear();
                MdeBelegPosition.Referenzen.Add(referenz);
                // Conversion factor from base unit to entry unit. For example MengeBasis 12 over
                // Menge 2 gives 6. It is skipped at zero to avoid dividing by zero.
                if (referenz.Menge != 0)
                    MdeBelegPosition.MengeUmrechnung = referenz.MengeBasis / referenz.Menge;
            }
            else
            {
                // A zero weight or an unparsable text is tried once more. Only a real parse
                // failure is reported as invalid input.
                if (menge == decimal.Zero)
                {
                    if (!decimal.TryParse(Menge,
                           System.Globalization.NumberStyles.Number,
                           System.Globalization.CultureInfo.CurrentCulture,
                           out menge))
                    {
                        ShowError(AppResources.ErrorInvalidInput);
                        SetFocus.Invoke(null);
                        return;
                    }
                }

                if (ColliHelper.IsColliErfassung(MdeBuilder, MdeBelegPosition))
                {
                    decimal mengeBasis = 0;

                    // Stock effect 1 leaves the base quantity at 0 for the batch prompt. Otherwise
                    // it comes from the target line, or from the first pallet position when there
                    // is one.
                    if (MdeBuilder.MdeBelegart.Bestandswirkung != 1)
                    {
                        mengeBasis = MdeBelegPosition.SollBelegPosition != null
                    ? MdeBelegPosition.SollBelegPosition.MengenCalculator.GetMengeBasis(menge, MdeBelegPosition.SollBelegPosition.MengeArt.GetValueOrDefault())
                        : 0;

                        var palPos = posRef.Paletten.FirstOrDefault()?.PalettePosItem;
                        if (palPos != null)
                            mengeBasis = palPos.MengeBasis.GetValueOrDefault();
                    }

                    var hasChargen = MdeBelegPosition.Chargenpflicht != null
                                     && (int)MdeBelegPosition.Chargenpflicht > 0;

                    var mdePosRef = hasChargen
                        ? await new ChargenHelper().RequestChargen(Navigation, MdeBuilder, MdeBelegPosition, mengeBasis, chBests, resHelper, userInput)
                        : await colliHelper.RequestColliesWithChargeSerienNr(userInput);

                    var mengeCheck = mdePosRef?.Menge;
                    // When the returned reference carries no quantity, the entered value is
                    // validated instead, so an empty reference is not checked as zero.
                    if (mengeCheck is null or 0)
                        mengeCheck = menge;

                    if (mdePosRef is null || !await ValidateMenge(mengeCheck))
                    {
                        SetFocus.Invoke(null);
                        return;
                    }

                    MdeBelegPosition.Referenzen.Clear();
                    MdeBelegPosition.Referenzen.Add(mdePosRef);
                    MdeBelegPosition.MengeBasis = mdePosRef.MengeBasis;
                    MdeBelegPosition.Menge = mdePosRef.Menge;
                    if (mdePosRef.Menge != 0)
                        MdeBelegPosition.MengeUmrechnung = mdePosRef.MengeBasis / mdePosRef.Menge;

                    // The batches are remembered under a lower-case "article:variant" key, so
                    // later lines of the same article can offer them.
                    MdeBuilder.AddToChargenStack(
                        $"{MdeBelegPosition.Artikelnummer}:{MdeBelegPosition.AuspraegungID}".ToLower(),
                        mdePosRef.Chargen);
                }
                else
                {
                    if (!await ValidateMenge(menge))
                    {
                        SetFocus.Invoke(null);
                        return;
                    }

                    //Buchung aus Restmenge
                    if (menge <= tmpMdeBelegPosition.Menge && tmpMdeBelegPosition.ToMengePosition().Chargen.Count == 1)
                    {
                        tmpMdeBelegPosition.SetMenge(tmpMdeBelegPosition.ToMengePosition().Pull(menge));
                    }

                    var mengePos = tmpMdeBelegPosition.ToMengePosition();

                    mengePos.MengeBasis = tmpMdeBelegPosition.MengenCalculator.GetMengeBasis(menge, tmpMdeBelegPosition.MengeArt.GetValueOrDefault());

                    tmpMdeBelegPosition.SetMenge(mengePos);

                    Menge = tmpMdeBelegPosition.Menge.GetValueOrDefault().ToString(CultureInfo.CurrentCulture);

                    if (MdeBuilder.MdeBelegart.ChargenpflichtModus != 0 &&
                        MdeBelegPosition.ArtikelItem.Chargenpflicht is > 0)
                    {
                        // Without a batch in the barcode, the typed text is not passed on as a
                        // batch, so the prompt starts empty.
                        if (!barcodeResult.ContainsKey("Chargenummer"))
                            userInput = ""; //neu hinzufügen, bei Eingabe der Menge vorhandene Charge berücksichtigen

                        var mdePosRef = await new ChargenHelper().RequestChargen(Navigation, MdeBuilder, tmpMdeBelegPosition, mengePos.MengeBasis, chBests, resHelper, userInput);

                        if (mdePosRef == null)
                        {
                            SetFocus.Invoke(null);
                            return;
                        }

                        if (ColliHelper.IsColliErfassung(MdeBuilder, MdeBelegPosition) &&
                            !await ValidateMenge(menge))
                        {
                            SetFocus.Invoke(null);
                            return;
                        }

                        tmpMdeBelegPosition.Referenzen.Clear();
                        tmpMdeBelegPosition.Referenzen.Add(mdePosRef);
                        tmpMdeBelegPosition.MengeBasis = mdePosRef.MengeBasis;
                        tmpMdeBelegPosition.Menge = mdePosRef.Menge;
                        if (mdePosRef.Menge != 0)
                            tmpMdeBelegPosition.MengeUmrechnung = mdePosRef.MengeBasis / mdePosRef.Menge;

                        MdeBelegPosition.Referenzen.Clear();
                        MdeBelegPosition.Referenzen.Add(mdePosRef);
                        MdeBelegPosition.MengeBasis = mdePosRef.MengeBasis;
                        MdeBelegPosition.Menge = mdePosRef.Menge;

                        if (mdePosRef.Menge != 0)
                            MdeBelegPosition.MengeUmrechnung = mdePosRef.MengeBasis / mdePosRef.Menge;

                        MdeBuilder.AddToChargenStack(
                            $"{MdeBelegPosition.Artikelnummer}:{MdeBelegPosition.AuspraegungID}".ToLower(),
                            mdePosRef.Chargen);
                    }

                    // Serial numbers are asked for only on the copy. Cancelling here keeps
                    // MdeBelegPosition's quantity unchanged.
                    if (!await RequestSeriennummern(tmpMdeBelegPosition))
                    {
                        SetFocus.Invoke(null);
                        return;
                    }

                    MdeBelegPosition.SetMenge(tmpMdeBelegPosition.ToMengePosition());
                }
            }

            var subTitle = string.Join(AppResources.TrennzeichenPunkt,
                new List<string>()
                {
                    MdeBelegPosition.Artikelnummer,
                    MdeBelegPosition.Bezeichnung1
                }
                .Where(a => !string.IsNullOrWhiteSpace(a)).ToArray());

            var ladTraeger = new LadungstraegerDataProvider(Navigation);
            await ladTraeger.RequestPositionLadungstraeger(MdeBuilder, MdeBelegPosition, true, subTitle);

            var userFieldTitle2 = $"{MdeBelegPosition.Artikelnummer}{AppResources.TrennzeichenPunkt}{MdeBelegPosition.Bezeichnung1}";

            var ufSrv = new UserFieldsService(Navigation);
            var ufs = MdeBelegPosition.UserDefinedFields.Clone();

            if (!await ufSrv.RequestUserFields(UserFieldAnzeigeModus.Position,
                    MdeBuilder,
                    MdeBelegPosition.UserDefinedFieldsClassName,
                    ufs,
                    MdeBelegPosition,
                    AppResources.CaptionUserFields,
                    userFieldTitle2))
            {
                SetFocus.Invoke(null);
                return;
            }

            // User fields are edited on a clone and written back only when the dialog confirms, so
            // cancelling discards the edits.
            MdeBelegPosition.UserDefinedFields = ufs;

            await AddPosition(MdeBelegPosition);
        }
        catch (BarCodeParserException bex)
        {
            ShowError(AppResources.ErrorInvalidInput + " " + bex.Message);
        }
        catch (WaageCommandParserException wex)
        {
            ShowError(wex.Message);
        }
        catch (Exception ex)
        {
            ShowError(ex.Message);
        }
        finally
        {
            // Always clears the re-entry guard, including on early returns and errors, so the next
            // entry is never blocked.
            inSubmit = false;
        }
    }

    public async Task AutoShowPositions(bool onStart)
    {
        // Bit 1 enables opening the positions on start and bit 2 enables it later. Zero disables
        // both.
        var mode = MdeBuilder.MdeBelegart.GetProperty<short>(10106);
        if (mode == 0) return;
        if (onStart && (mode & 1) == 0) return;
        if (!onStart && (mode & 2) == 0) return;

        await ShowPositions();
    }

#if OTHER_VERSION // other version: needs members that exist nowhere; nothing calls AutoSaveIfRequired
    private async Task AutoSaveIfRequired()
    {
        if (MdeBuilder.MdeBelegart.OnlineKommissionierungModus == 1 ||
            MdeBuilder.MdeBelegart.OnlineKommissionierungModus == 3)
            ShowOnlineKomm = _inKommProcess;

        // Automatic saving applies only when this setting is -1 and a position limit exists. It is
        // suppressed during online picking or in master mode 1.
        var maxPosSave = MdeBuilder.MdeBelegart.GetProperty<short>(10086) == -1;
        if (maxPosSave && MdeBuilder.MdeBelegart.MaxAnzahlPositionen > 0)
        {
            if (_inKommProcess)
                return;

            if ((int?)MdeBuilder.MdeBelegart.OnlinekommissionierungMasterModus == 1)
                return;

            // Counts only actual-quantity positions without a target-line id. Reaching the limit
            // saves the document as a new position.
            if (MdeBuilder.MdeBeleg.PositionenFlattern()
                    .Count(a => a.PosType == MdePositionsType.Isposition && a.MdeBelPosStID.GetValueOrDefault() == 0) >=
                MdeBuilder.MdeBelegart.MaxAnzahlPositionen)
            {
                await SaveBeleg(BelegSaveMode.NewPosition);
            }
        }
    }
#endif

    private async Task<bool> RequestSignature()
    {
        if (MdeBuilder.MdeBelegart.MitUnterschriftBool)
        {
            var sign = new SignaturePadPage(SettingsService)
            {
                Title1 = AppResources.Signature,
                Title2 = TitleCaption2
            };

            await Navigation.PushAsync(sign);
            var result = await sign.ClosedTask;

            // Null means the signature page was cancelled, which stops the calling flow. An empty
            // image is accepted but not stored.
            if (result == null)
                return false;

            if (result.Bild.Length != 0)
                MdeBuilder.MdeBeleg.Bilder.Add(result);
        }

        return true;
    }

    private async Task ShowPositionInfo(bool autoOpen)
    {
        try
        {
            // Opens only when both the article and the variant are loaded. An automatic open also
            // requires the stock dialog setting.
            if (MdeBelegPosition != null
                && MdeBelegPosition.ArtikelItem != null
                && MdeBelegPosition.ArtikelVariantItem != null
                && (!autoOpen || MdeBuilder.MdeBelegart.IstLagerBestandAnzeigeDialogBool))
            {
                var subTitle = string.Join(AppResources.TrennzeichenPunkt, new List<string>()
            {
                MdeBelegPosition.Artikelnummer, MdeBelegPosition.Bezeichnung1
                }.ToArray());

                var page = new BelegPositiondetailsPage(MdeBuilder, MdeBelegPosition, this,
                    AppResources.CaptionArtikelInformation,
                    subTitle );

                await page.InitUserFieldsMdeBelegPosition();
                await Navigation.PushAsync(page);
                await page.ClosedTask;
                RefreshBezeichnungByRequest(null);
            }
        }
        catch (Exception ex)
        {
            ShowError(ex.Message);
        }
    }

    /// <summary>
    /// Anzeige des Memo-Felds sowie der ABF-Felder des MdeBeleg's
    /// </summary>
    /// <returns>True = Speichern, False = Abbrechen</returns>
    public async Task<bool> ShowMdeBelegKopfInfo(bool editMemo = false)
    {
        try
        {
            var referenzTypen = new List<string>() {"VK", "EK"};


            // Sales and purchase references (VK/EK) get the page with user fields, compared
            // case-insensitively. Other documents get only the memo.
            if (referenzTypen.Contains(MdeBuilder.MdeBeleg.ReferenzTyp?.ToUpper()))
            {
                var result = await ShowMdeBelegKopfInfoAbf(editMemo);
                if (result == null)
                    return false;

                MdeBuilder.MdeBeleg.Memo = result.Memo;
                // Returns false after an error, so callers do not treat a failed dialog like a save.
                result.UserFields.Overwrite(MdeBuilder.MdeBeleg.UserDefinedFields);
            }
            else
            {
                var memo = await ShowMdeMemo(editMemo);
                MdeBuilder.MdeBeleg.Memo = memo;
            }

            OnPropertyChanged(nameof(DetailIcon));
            return true;
        }
        catch (Exception ex)
        {
            ShowError(ex.Message);
        }

        return false;
    }

    public async Task<BelegKopfInfoPageResult> ShowMdeBelegKopfInfoAbf(bool editMemo)
    {
        try
        {
            var page = new BelegKopfInfoPage(MdeBuilder, AppResources.CaptionUserFields, TitleCaption2)
            {
                MdeBeleg = MdeBuilder.MdeBeleg,
                Sollbeleg = MdeBuilder.SollBeleg,
                Memo = MdeBuilder.MdeBeleg.Memo,
                EditMemo = editMemo
            };


            await page.InitUserFieldsMdeBeleg();
            await Navigation.PushAsync(page);

            // Null from the page means cancel. Null is also returned after an error.
            return await page.ClosedTask;
        }
        catch (Exception ex)
        {
            ShowError(ex.Message);
        }

        return null;
    }

    public async Task<string> ShowMdeMemo(bool editMemo)
    {
        try
        {
            var page = new MemoPage(SettingsService)
            {
                MdeBeleg = MdeBuilder.MdeBeleg,
                Memo = MdeBuilder.MdeBeleg.Memo,
                IsEditMode = editMemo,
                Title1 = AppResources.CaptionMemo,
                Title2 = TitleCaption2
            };

            await Navigation.PushAsync(page);

            return await page.ClosedTask;
        }
        catch (Exception ex)
        {
            ShowError(ex.Message);
        }

        return null;
    }

    private void RefreshBezeichnungByRequest(MdeBelegartenEventRequest response)
    {
        MdeBelegPositionHelper.RefreshBezeichnungByRequest(response, MdeBelegPosition, true);

        OnPropertyChanged(nameof(Bezeichnung2));
        OnPropertyChanged(nameof(Bezeichnung3));
        OnPropertyChanged(nameof(Bezeichnung4));
        OnPropertyChanged(nameof(Bezeichnung5));
        OnPropertyChanged(nameof(Bezeichnung6));
        OnPropertyChanged(nameof(Bezeichnung7));
        OnPropertyChanged(nameof(Bezeichnung2Visible));
        OnPropertyChanged(nameof(Bezeichnung3Visible));
        OnPropertyChanged(nameof(Bezeichnung4Visible));
        OnPropertyChanged(nameof(Bezeichnung5Visible));
        OnPropertyChanged(nameof(Bezeichnung6Visible));
        OnPropertyChanged(nameof(Bezeichnung7Visible));
    }

    private void SetPaletteLagerplatz(PalettenItem palItem, LagerplaetzeItem lp)
    {
        if (lp == null || palItem == null)
            return;

        // Recurses so that every nested pallet gets the same storage place as its parent.
        if (palItem.ChildPaletten.Any())
        {
            foreach (var pal in palItem.ChildPaletten)
                SetPaletteLagerplatz(pal, lp);
        }

        palItem.LagerPlatz = lp;
        palItem.LagerplatzID = lp.PlatzID;
    }
    #endregion
    private class UserInputCommand
    {
        public UserInputCommandType UserInputCommandType { get; set; }
        public Tuple<ArtikelItem, ArtikelVariantenItem> Artikel { get; set; }
        public LagerplaetzeItem Lagerplatz { get; set; }
    }
}
