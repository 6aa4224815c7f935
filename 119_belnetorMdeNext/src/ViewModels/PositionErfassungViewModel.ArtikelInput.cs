using System;
using System.Linq;
using System.Threading.Tasks;
using System.Collections.Generic;
using Xamarin.Forms;
using belnetor.Mde.Next.DataProviders;
using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.Builders;
using belnetor.Mde.Next.Behaviors;
using belnetor.Mde.Next.Views;
using belnetor.Extensions.Data.FromSage;
using belnetor.Mde.Next.Resources;
using belnetor.Mde.Next.Validators;
using belnetor.Mde.Next.Services;

namespace belnetor.Mde.Next.ViewModels
{
    public partial class PositionErfassungViewModel : MdeBaseViewModel
    {
        /// <summary>
        /// Opens the cart and applies the user's choice. The positions are synced first so the cart
        /// shows up-to-date soll status.
        /// </summary>
        async Task ShowPositionsInternal()
        {
            ChangeBarBackgroundColor(null);

            // && binds tighter than ||. The cart opens when the soll document has positions, or
            // when the document itself has any, even without a soll document.
            if (MdeBuilder.SollBeleg != null && MdeBuilder.SollBeleg.Positionen.Any()
                || MdeBuilder.MdeBeleg.Positionen.Any())
            {
                // The sync starts at the storage location of the current position, or at 0 when
                // there is none.
                await MdeBuilder.SyncSollBelegPositionsStatus(MdeBuilder.SollBeleg, new SuggestPositionBehavior{MultiPosVorschlag = 1, LagerplatzIdStartPoint = MdeBelegPosition?.LagerPlatzID ?? 0});

                var vm = new BelegPositionenViewModel(Navigation, MdeBuilder) { Title = AppResources.Cart, Subtitle = TitleCaption2 };

                await Navigation.PushAsync(new BelegPositionenPage(vm));
                // Null means the cart was closed through "new position". Otherwise the result is
                // the chosen line.
                var pos = (MdeBelegPosition)await vm.ClosedTask;

                // A line from the soll document is never edited directly. It only seeds the
                // suggestion of a matching position.
                if (pos != null && pos.Parent.IstSollBelegBool) // choose position from soll beleg item
                {
                    await SuggestNextPosition(new SuggestPositionBehavior
                    {
                        SollbelegMdeBelPosId = pos.MdeBelPosID,
                        Artikelnummer = pos.Artikelnummer,
                        AuspraegungId = pos.AuspraegungID,
                        LagerplatzIdStartPoint = MdeBelegPosition?.LagerPlatzID ?? pos.LagerPlatzID,
                        MultiPosVorschlag = 0
                    });
                }
                else
                {
                    var selectedPos = pos;

                    if (selectedPos == null) // try a new position was pressed
                    {
                        // Return early because none of the refreshes below apply when no position
                        // was chosen.
                        await SuggestNextPosition(new SuggestPositionBehavior { NewPositionNeeded = true, MultiPosVorschlag = 0 });
                        return;
                    }

                    await SetPosition(selectedPos, false);
                    OnPropertyChanged(nameof(MengeBezeichnung));
                    OnPropertyChanged(nameof(MdeBelegPosition));
                    OnPropertyChanged(nameof(PositionsCreatedVisible));
                    OnPropertyChanged(nameof(PositionsCreated));
                    OnPropertyChanged(nameof(Progress));
                    OnPropertyChanged(nameof(ShowMaxPositionsReached));
                }
            }
            else
            {
                ShowError(AppResources.MessagePositionsNotCreated);
            }
        }

        async Task ShowPositions()
        {
            try
            {
                // Any exception ends up as an error message instead of escaping the command.
                await ShowPositionsInternal();
            }
            catch (Exception ex)
            {
                ShowError(ex.Message);
            }
            finally
            {
                // Focus is reset on every path, including after an error.
                SetFocus.Invoke(null);
            }
        }

        /// <summary>
        /// Makes pos the current position. manual clears the remembered raw scan. A null pos leaves
        /// no current position.
        /// </summary>
        async Task SetPosition(MdeBelegPosition pos, bool manual)
        {
            // Releases the storage location of the outgoing position before switching.
#if OTHER_VERSION // SetLagerplatz(builder, …) and RestoreGescanntePosition exist nowhere
            MdeBelegPosition?.SetLagerplatz(MdeBuilder, null);
#endif

            // Clearing first means the assignment below goes from null to pos, even when the same
            // position is chosen again.
            if (pos == MdeBelegPosition)
                MdeBelegPosition = null;

#if OTHER_VERSION // see above
            await MdeBuilder.RestoreGescanntePosition(pos);
#endif

            MdeBelegPosition = pos;
            // With a null pos, the storage location has been released and nothing else is set.
            if (pos == null) return;

#if OTHER_VERSION // VersandEinheit/ParentMdeVE/VERefCode on the position, ProcessSammelpaletteAufloesen, UpdateVeProperties exist nowhere
            if (string.IsNullOrEmpty(MdeBelegPosition.VersandEinheit))
            {
                if (pos.ParentMdeVE != null && string.IsNullOrEmpty(MdeBelegPosition.ScanValue))
                {
                    // Rebuilds the scan value as the reference code, a comma, then the parent VE
                    // query, for example "R1,q".
                    pos.ScanValue = MdeBelegPosition.VERefCode + "," + pos.ParentMdeVE.GetQuery(MdeBelegPosition.MengeBasis.GetValueOrDefault(), MdeBelegPosition.Artikelnummer, MdeBelegPosition.AuspraegungID);
                }
                else if (pos.ScanValue != VENummer)
                {
                    // If resolving the pallet fails, the position stays current but VE properties
                    // and captions are not updated.
                    if ((await MdeBuilder.ProcessSammelpaletteAufloesen(MdeBelegPosition)) == false)
                        return;
                }
            }

            MdeBuilder.UpdateVeProperties(MdeBelegPosition);
#endif

            // The scan value wins over the article number. It is cleared at the end, so it must be
            // copied here first.
            VENummer = MdeBelegPosition.ScanValue ?? MdeBelegPosition.Artikelnummer;
            if (manual)
            {
                VENummerScanned = null;
            }
#if OTHER_VERSION // LagerplaetzeItem.SetLagerplatz exists nowhere
            MdeBelegPosition.Lagerplatz?.SetLagerplatz(MdeBuilder, null);
#endif
            OnPropertyChanged(nameof(MdeBelegPosition));
            OnPropertyChanged(nameof(BilderIconEnabled));
            OnPropertyChanged(nameof(BilderIconColor));
            OnPropertyChanged(nameof(InfoIconEnabled));
            OnPropertyChanged(nameof(InfoIconColor));

            Kurzbezeichnung = MdeBelegPosition.Bezeichnung1;
            OnPropertyChanged(nameof(Kurzbezeichnung));

            var ba = MdeBuilder.MdeBelegart.GetProperty<string>(10003);
            MengeBezeichnung = string.Format(AppResources.CaptionMenge, ba);
            if (MdeBuilder.MdeBelegart.IstInventurBool)
                MengeBezeichnung = string.Format(AppResources.CaptionMenge, AppResources.InventurMengeBezeichnung);

            OnPropertyChanged(nameof(MengeBezeichnung));
            BilderIconColor = new Color(0, 0, 0);
            OnPropertyChanged(nameof(BilderIconColor));
            // Must stay last, because the steps above still read ScanValue.
            MdeBelegPosition.ScanValue = null;
        }

        /// <summary>
        /// Shows the pallet picker. If the user cancels, the pallet passed in comes back unchanged.
        /// </summary>
        async Task<PalettenItem> UserSelectPalette(PalettenItem pal, bool untieMischpalette, short mischpaletteAufloesenModus, bool multiselect)
        {
            var vm = new PaletteSelectViewModel(Navigation, MdeBuilder, multiselect) { Title = (untieMischpalette ? AppResources.CaptionSelectVersandeinheitArtikel : AppResources.CaptionSelectPalette), Subtitle = pal.CollectionKey, MischpaletteAufloesenModus = mischpaletteAufloesenModus};

            vm.SetPalette(pal, MdeBuilder.Mengenart, untieMischpalette);

            await Navigation.PushAsync(new PaletteSelectPage(vm));

            var res = (PalettenItem)await vm.ClosedTask;

            if (res == null)
                return pal;

            return res;
        }

        async Task<bool> HandleNveInput(long nve, short? belegjahr)
        {
            // Modes above 1 make a mixed pallet be split into its articles.
            var mischpaletteAufloesenModus = MdeBuilder.MdeBelegart.GetProperty<short>(10007);
            bool untieMischpaletten = mischpaletteAufloesenModus > 1;
            PalettenItem pal = await new PalettenDataProvider(Navigation).Get(nve, belegjahr);
            if (pal == null)
            {
                // The year is only shown when one was supplied, for example "123:0" when the
                // caller passed 0.
                var nveErr = belegjahr.HasValue ? $"{nve}:{belegjahr ?? 0}" : nve.ToString();
                ShowError(string.Format(AppResources.ErrorArtikelEanNveFailedToInit, nveErr));
                return false;
            }

            // Document types with a stock effect below 1 drop zero-quantity lines from the pallet.
            if (MdeBuilder.MdeBelegart.Bestandswirkung < 1)
                pal = pal.DropZeroPositions();

            // PalInPalWirkung 4 lets the user choose, 5 takes the last child pallet scanned, and 0
            // flattens to all positions. Other values keep the children as loaded.
            if (pal.ChildPaletten.Any())
            {
                if ((MdeBuilder.MdeBelegart.PalInPalWirkung ?? 0) == 4) // multi choice
                {
                    // Multiselect only when bit 2 is clear. For example, MengenVorschlagModus 1
                    // allows multiselect and 3 does not.
                    bool multiselect = (MdeBuilder.MdeBelegart.MengenVorschlagModus & 2) == 0;
                    pal = await UserSelectPalette(pal, untieMischpaletten, mischpaletteAufloesenModus, multiselect);
                }

                if ((MdeBuilder.MdeBelegart.PalInPalWirkung ?? 0) == 5) // last palette scanned
                    pal = pal.ChildPaletten.OrderByDescending(a => a.VaterPosIndex).First();

                if ((MdeBuilder.MdeBelegart.PalInPalWirkung ?? 0) == 0) // all positions
                {
                    pal.ChildPaletten.Clear();
                }
            }

            // Both flags are plain bools, so & gives the same result as &&.
            if (pal.IsMischPalette & untieMischpaletten)
            {
                pal = await UserSelectPalette(pal, untieMischpaletten, mischpaletteAufloesenModus, true);
            }

            // the pallet's positions (and headers of pallets in pallets) join the document
            var palPositionen = (await MdeBuilder.AddPalette(pal, pal.LagerPlatz ?? MdeBelegPosition?.Lagerplatz, MdeBelegPosition?.SollBelegPosition))?.ToList();
            bool res = palPositionen?.Any() == true;
            foreach (var palPos in palPositionen ?? new List<MdeBelegPosition>())
                await AddPosition(palPos, false);

            OnPropertyChanged(nameof(PositionsCreatedVisible));
            OnPropertyChanged(nameof(PositionsCreated));
            OnPropertyChanged(nameof(MdeBelegPosition));
            OnPropertyChanged(nameof(MengeBezeichnung));
            OnPropertyChanged(nameof(ShowMaxPositionsReached));
            // The VE field becomes read-only only after the pallet was processed successfully.
            VeNummerReadonly = res;
            return res;
        }

        async Task HandleArtikelInput()
        {
            // Kept before VENummer is rewritten by events and barcode parsing, so the position can
            // store what was actually entered.
            var scanValue = VENummer;
            MdeBelegartenEventRequest response = null;

            // Re-entrancy guard against a second scan arriving while this one awaits. It is set
            // before the try, so the finally always clears it.
            if (_inartikelInput) return;
            _inartikelInput = true;

            try
            {                
                // Plausibilität Datenerfassungsbeleg Scan: Positionen pro Beleg regeln
                var maxValidator = new MdeBelPosMaxAnzahlValidator();
                // The limit on positions per document is checked before the scan is interpreted at
                // all.
                var valid = await MdeBuilder.Validator.ProcessToastStatus(maxValidator.ValidateAsync(MdeBuilder, MdeBelegPosition));
                if (!valid)
                {
                    VENummer = null;
                    SetFocus.Invoke(null);
                    return;
                }

                // Starts at 0, not null, so a later NVE error message shows ":0" unless an event
                // supplies a year.
                short? belegjahr = 0;
                response = await MdeBuilder.ProcessUserInputEvent(BelegartenUserInputEvents.UserInputArtikel, VENummer, MdeBelegPosition);
                if (response != null)
                {
                    // Jump to a soll line only when the event refers to the soll document loaded
                    // here.
                    if (MdeBuilder.SollBeleg != null && (response.SollMdeBelPosID ?? 0) > 0 && response.SollMdeBelID == MdeBuilder.SollBeleg.MdeBelID)
                    {
                        var sollPos = MdeBuilder.SollBeleg.Positionen.Find(a => a.MdeBelPosID == response.SollMdeBelPosID);
                        if (sollPos != null)
                        {
                            await SuggestNextPosition(new SuggestPositionBehavior
                            {
                                SollbelegMdeBelPosId = sollPos.MdeBelPosID, // choose next mengen position just from soll beleg
                                Artikelnummer = sollPos.Artikelnummer,
                                AuspraegungId = sollPos.AuspraegungID,
                                LagerplatzIdStartPoint = MdeBelegPosition?.LagerPlatzID ?? sollPos.LagerPlatzID,
                                MultiPosVorschlag = 0
                            }, true);
                            return;
                        }
                    }

                    if (!string.IsNullOrWhiteSpace(response.Input) && response.Input.ToLower() != VENummer.ToLower())
                        VENummer = response.Input;
                    if (!string.IsNullOrWhiteSpace(response.Artikelnummer) || response.Versandeinheit.HasValue)
                    {
                        if (!string.IsNullOrEmpty(response.Artikelnummer))
                            VENummer = response.Artikelnummer;
                        // Applied after the article number, so a VE number overrides it, for
                        // example 123 becomes "00123".
                        if (response.Versandeinheit.HasValue)
                            VENummer = $"00{response.Versandeinheit}";

                        if (response.Belegjahr.HasValue)
                            belegjahr = response.Belegjahr;
                    }
                }

                // Parses the raw scan, not the VENummer that the event may have rewritten.
                var barcodeResult = await ScannerInputService.Parse(ScanField.Artikel, VENummerScanned, MdeBuilder.MdeBelegart);
                if (await HandleSpecialArtikelInput(barcodeResult))
                {
                    RefreshBezeichnungByRequest(response);
                    MdeBelegPosition.ScanValue = scanValue;
                    await Task.Delay(1);
                    if (string.IsNullOrEmpty(Menge))
                    {
                        SetFocus.Invoke(null);
                        return;
                    }
                    SetFocus.Invoke(nameof(Menge));
                    return;
                }

                // A NATO stock number only fills the caption. Processing continues to storage
                // location input and stops once that input has set an article.
                if (barcodeResult.ContainsKey("NatoStockNumber"))
                {
                    Kurzbezeichnung = barcodeResult["NatoStockNumber"];
                    VENummer = null;

                    var lkOk = await HandleLagerPlatzInput();
                    if (!lkOk)
                        return;

                    if (MdeBelegPosition.ArtikelItem != null)
                        return;
                }

                if (barcodeResult.ContainsKey("SSCC"))
                {
                    VENummer = barcodeResult["SSCC"];

                    // A non-numeric SSCC ends processing without an error message.
                    if (!long.TryParse(VENummer, out long nve))
                        return;

                    if (!await MdeBuilder.ValidateEvent(BelegartenSubmitEvents.SubmitArtikel, VENummer, MdeBelegPosition))
                    {
                        VENummer = null;
                        return;
                    }

                    var nveOk = await HandleNveInput(nve, belegjahr);

                    if (nveOk)
                    {
                        if (response != null)
                           RefreshBezeichnungByRequest(response);
                        else
                        {
                            var responseBPAvorschlag = await MdeBuilder.ProcessUserInputEvent(BelegartenUserInputEvents.AfterSollPositionVorschlag, VENummer, MdeBelegPosition);
                            RefreshBezeichnungByRequest(responseBPAvorschlag);
                        }

                        MdeBelegPosition.ScanValue = scanValue;
                        SetFocus.Invoke(nameof(Menge));
                    }
                    else
                        VENummer = null;

                    return;
                }

                if (barcodeResult.ContainsKey("GTIN"))
                    VENummer = barcodeResult["GTIN"];

                // The article number is used only when no variant id came with it.
                if (barcodeResult.ContainsKey("Artikelnummer") && !barcodeResult.ContainsKey("AuspraegungId"))
                    VENummer = barcodeResult["Artikelnummer"];

                var artikelDataprovider = new ArtikelDataProvider(Navigation) { Title = AppResources.CaptionSelectArtikel, Title2 = !string.IsNullOrWhiteSpace(TitleCaption2) ? TitleCaption2 : SettingsService.GetTranslation(MdeBuilder.MdeBelegart.Bezeichnung) };
                var artInit = await artikelDataprovider.LookupAsync(0, 0, VENummer, (MdeBuilder.MdeBelegart.GetProperty<short>(10102) == 2), false);
                if (artInit == null)
                {
                    ShowError(string.Format(AppResources.ErrorArtikelEanNveFailedToInit, VENummer));
                    VENummer = null;
                    return;
                }

                // Mode -1 replaces the article with its split article when one exists.
                if (MdeBuilder.MdeBelegart.GetProperty<short>(10079) == -1 /* zerteilen replace */)
                {
                    var splitArt = await new ArtikelDataProvider(Navigation).LookupSplit(artInit.Item1.Artikelnummer, artInit.Item2.AuspraegungID, TitleCaption2);
                    if (splitArt != null)
                        artInit = splitArt;
                }

                if (!await MdeBuilder.ValidateEvent(BelegartenSubmitEvents.SubmitArtikel, artInit.Item1.Artikelnummer, MdeBelegPosition))
                {
                    VENummer = null;
                    return;
                }

                LagerplaetzeItem lp = null;
                if ((MdeBuilder.MdeBeleg.Positionen.Any() || MdeBuilder.MdeBelegart.IstInventurBool) && MdeBelegPosition.Lagerplatz != null)
                    lp = MdeBelegPosition.Lagerplatz;

                if (lp == null && MdeBelegPosition.Lagerplatz != null)
                    lp = MdeBelegPosition.Lagerplatz;

                bool artikelOk = await Validate(artInit.Item1, artInit.Item2, lp);
                if (!artikelOk)
                {
                    await SuggestNextPosition(new SuggestPositionBehavior
                    {
                        LagerplatzIdStartPoint = (MdeBelegPosition.Lagerplatz != null ? MdeBelegPosition.Lagerplatz.PlatzID : 0),
                        MultiPosVorschlag = 0
                    });
                }
                else
                {
                    if (response != null)
                        RefreshBezeichnungByRequest(response); 
                    else
                    {
                        var responseBPAvorschlag = await MdeBuilder.ProcessUserInputEvent(BelegartenUserInputEvents.AfterSollPositionVorschlag, VENummer, MdeBelegPosition);
                        RefreshBezeichnungByRequest(responseBPAvorschlag);
                    }

                    MdeBelegPosition.ScanValue = scanValue;

                    MdeBelegPosition.InitialBarcodeResult = barcodeResult;
                    Data.BarcodeScannPosition scannedPosition = barcodeResult.GetBarcodeScannPosition();
                    // The quantity is booked automatically only when the barcode's article matches
                    // the initial input, ignoring case, and carries a quantity above 0.
                    if (scannedPosition != null && !string.IsNullOrWhiteSpace(scannedPosition.Artikelnummer)
                        && scannedPosition.Artikelnummer.Equals(_mdePos.InitialUserInput, StringComparison.OrdinalIgnoreCase)
                        && scannedPosition.Menge > 0)
                    {
                        await SubmitMengeInput(scannedPosition);
                    }

                    // Blank parts are skipped, so an article "4711" without a description gives
                    // just "4711".
                    var subTitle = String.Join(AppResources.TrennzeichenPunkt, new List<String>() { MdeBelegPosition.Artikelnummer, MdeBelegPosition.Bezeichnung1 }.Where(a => !string.IsNullOrWhiteSpace(a)).ToArray());
                    var ldtProvider = new LadungstraegerDataProvider(Navigation);
                    await ldtProvider.RequestPositionLadungstraeger(MdeBuilder, MdeBelegPosition, false, subTitle);

                    ValidateSuggestNextPosition();
                }             
            }
            catch (BarCodeParserException bex)
            {
                ShowError(AppResources.ErrorInvalidInput + ": " + bex.Message);
                VENummer = null;
            }
            catch (Exception ex)
            {
                ShowError(AppResources.ErrorInvalidInput + ": " + ex.Message);
                VENummer = null;
            }
            finally
            {
                _inartikelInput = false;

                // to refresh properties
                OnPropertyChanged(nameof(PositionsCreatedVisible));
                OnPropertyChanged(nameof(PositionsCreated));
                OnPropertyChanged(nameof(MdeBelegPosition));
                OnPropertyChanged(nameof(MengeBezeichnung));
                OnPropertyChanged(nameof(LagerkennungReadonly));
                OnPropertyChanged(nameof(VeNummerReadonly));
                OnPropertyChanged(nameof(InfoIconEnabled));
                OnPropertyChanged(nameof(InfoIconColor));
                OnPropertyChanged(nameof(BilderIconEnabled));
                OnPropertyChanged(nameof(BilderIconColor));
                OnPropertyChanged(nameof(ShowFinishedLabelPosition));
                OnPropertyChanged(nameof(ShowFinishedLabelOnlineKomm));
                OnPropertyChanged(nameof(ShowFinishedLabelSaveBeleg));
                OnPropertyChanged(nameof(ShowMaxPositionsReached));
                OnPropertyChanged(nameof(ShowOnlineProdStart));
                OnPropertyChanged(nameof(ShowOnlineProdEnde));

                SetFocus.Invoke(null);
            }
        }

        /// <summary>
        /// Splits a HIBCC value at the first '/' into article and batch, and drops one trailing
        /// '%'. For example, "A1%/L7" gives article "A1" and batch "L7". Returns false so normal
        /// article handling still runs.
        /// </summary>
        async Task<bool> HandleSpecialArtikelInput(BarCodeResult result)
        {
            if (result.ContainsKey("HIBCC"))
            {
                string hibcc = result["HIBCC"];

                int seperatorId = hibcc.IndexOf('/');
                if (seperatorId > -1)
                {
                    VENummer = hibcc.Substring(0, seperatorId).Trim();
#if OTHER_VERSION // MdeBelegPosition.ArtikelChargenNummer exists nowhere (batches are references here)
                    MdeBelegPosition.ArtikelChargenNummer = hibcc.Substring(seperatorId + 1).Trim();
#endif
                    if(VENummer.EndsWith("%"))
                        VENummer = VENummer.Substring(0, VENummer.Length - 1);
                }
                else
                {
                    VENummer = hibcc.Trim();
                }
            }

            return false;
        }

        async Task<bool> RequestSeriennummern(MdeBelegPosition mdeBelegPosition)
        {
            var snHelper = new Builders.SeriennummerHelper();
            // A missing base quantity is passed as 0.
            return await snHelper.RequestSeriennummern(Navigation, MdeBuilder, mdeBelegPosition, mdeBelegPosition.MengeBasis ?? 0);
        }

        async Task AddPosition(MdeBelegPosition mdePos, bool suggestNext = true)
        {
            // Guards against adding the same object twice when a position is stored again.
            if (!MdeBuilder.MdeBeleg.Positionen.Contains(mdePos))
                MdeBuilder.AddPosition(mdePos);

            // The scanned position is stored even when it was already in the list.
            await MdeBuilder.InsertGescanntePosition(mdePos);
            PositionsCreated = MdeBuilder.MdeBeleg.Positionen.Count.ToString();
            OnPropertyChanged(nameof(Progress));
            // Soll quantities are synced after the count changes, so the next suggestion sees
            // them.
            MdeBuilder.SyncSollBelegMengeVerarbeitet();
            if (suggestNext)
                await SuggestNextPosition(new SuggestPositionBehavior { LagerplatzIdStartPoint = mdePos.LagerPlatzID, MultiPosVorschlag = 0 });
        }

#if OTHER_VERSION // other version of the article step (MhdAblaufdatum, MengeF, KollektionsKZ, Rostfilmzeit, ChargenAbloesenPositionen exist nowhere); built: Validate in PositionErfassungViewModel.ArtikelValidation.cs
        public async Task<bool> SetArtikel(ArtikelItem artItem, ArtikelVariantenItem artVariantItem, LagerplaetzeItem lagerPlatzItem)
        {
            // Pending batch replacements are consumed one per article. The first entry overrides
            // the chosen variant and is removed.
            if (MdeBuilder.ChargenAbloesenPositionen != null && MdeBuilder.ChargenAbloesenPositionen.Count > 0)
            {
                artVariantItem = MdeBuilder.ChargenAbloesenPositionen[0].ArtikelVarianten;
                MdeBuilder.ChargenAbloesenPositionen.RemoveAt(0);
            }

            // The expiry date of the current position is carried over only when the article has an
            // expiry date of its own.
            if (MdeBelegPosition != null && MdeBelegPosition.MhdAblaufdatum != null)
            {
                if (artItem != null && artItem.MHDAblaufDatum != null)
                { 
                    artItem.MHDAblaufDatum = MdeBelegPosition.MhdAblaufdatum; 
                }
            }

            MdeBelegPosition mdePos = new MdeBelegPosition
            {
                Artikelnummer = artItem.Artikelnummer,
                MdeBeleg = MdeBuilder.MdeBeleg,
                Parent = MdeBuilder.MdeBeleg,
                AuspraegungID = artVariantItem.AuspraegungID,
                MengeF = 0,
                KollektionsKZ = artVariantItem.Charge,
                Lagerplatz = lagerPlatzItem,
                MhdAblaufdatum = artItem?.MHDAblaufDatum,
                IsCreated = true,
            };

            // An empty string rather than null when there is no current position.
            mdePos.ScanValue = MdeBelegPosition?.ScanValue ?? "";
            
            // Rostfilmzeit
            if(artVariantItem.Rostfilmzeit != DateTime.MinValue)
                mdePos.ArtikelChargenNummer = artVariantItem.Rostfilmzeit.ToString();

            await AddPosition(mdePos);
            return true;
        }
#endif

        private async Task<bool> ValidateMenge(decimal? menge)
        {
            // Three stages that stop at the first failure: the field rule, the position and
            // quantity rule, then the document type event.
            var ok = await MdeBuilder.Validator.Validate<decimal?>("Menge", menge);

            if (ok)
                ok = await MdeBuilder.Validator.Validate<Tuple<MdeBelegPosition, decimal?>>(new Tuple<MdeBelegPosition, decimal?>(MdeBelegPosition, menge));

            if (ok)
                ok = await MdeBuilder.ValidateEvent(BelegartenSubmitEvents.SubmitMenge, Menge, MdeBelegPosition);

            return ok;
        }
    }
}
