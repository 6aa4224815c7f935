using belnetor.Mde.Next.Behaviors;
using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.DataProviders;
using belnetor.Mde.Next.Resources;
using belnetor.Mde.Next.Services;
using belnetor.Mde.Next.Validators;
using belnetor.Mde.Next.Views;
using MvvmHelpers;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Xamarin.Forms;
using PositionsTyp = belnetor.Mde.Next.Data.MdePositionsType;

namespace belnetor.Mde.Next.ViewModels
{
    public partial class PositionErfassungViewModel : MdeBaseViewModel
    {
        /// <summary>
        /// Handle barcode scann
        /// </summary>
#if OTHER_VERSION // other version: needs members that exist nowhere; nothing calls OnBarcodeScanned
        public async Task<bool> OnBarcodeScanned()
        {
            bool result = true;
            bool ownsInput = false;

            try
            {
                await Task.Delay(1);

                // Re-entrancy guard. A scan that arrives while another is still being processed
                // returns true and does nothing. The flag is cleared in the finally block only by
                // the scan that set it.
                if (_inLpInput)
                {
                    return true;
                }

                // Keep the raw scanned text. Kurzbezeichnung may be rewritten below by the server
                // hints, but ScanValue must hold what was actually scanned.
                string value = Kurzbezeichnung;

                _inLpInput = true;
                ownsInput = true;

                // The position-count limit is checked before any lookup. When it is reached, the
                // input is cleared and no location or shipping unit is loaded.
                bool valid = await MdeBuilder.Validator.ProcessToastStatus(new MdeBelPosMaxAnzahlValidator().ValidateAsync(MdeBuilder, MdeBelegPosition));

                if (!valid)
                {
                    Kurzbezeichnung = null;
                    SetFocus?.Invoke(null);
                    return false;
                }

                // This is set only by a shipping-unit hint. It is passed on to HandleNveInput.
                short? forceBelegjahr = null;

                // Check if we got a NVE code
                MdeBelegartenEventRequest response = await MdeBuilder.ProcessUserInputEvent(BelegartenUserInputEvents.UserInputLagerplatz, Kurzbezeichnung);

                if (response != null)
                {
                    // The hint points at a target position. It is used only if it belongs to the
                    // currently loaded SollBeleg; a hint for another document falls through to the
                    // other branches.
                    if (MdeBuilder.SollBeleg != null && response.SollMdeBelPosID != null && response.SollMdeBelPosID > 0 &&
                       response.SollMdeBelID == MdeBuilder.SollBeleg.MdeBelID)
                    {
                        // We have a SollBeleg position, get it
                        MdeBelegPosition row = MdeBuilder.SollBeleg.Positionen.Find(p => p.MdeBelPosID == response.SollMdeBelPosID);

                        if (row != null)
                        {
                            // The search starts from the current position's storage location if
                            // there is one, otherwise from the target row's location.
                            await SuggestNextPosition(new SuggestPositionBehavior()
                            {
                                SollbelegMdeBelPosId = row.MdeBelPosID,
                                Artikelnummer = row.Artikelnummer,
                                AuspraegungId = row.AuspraegungID,
                                LagerplatzIdStartPoint = MdeBelegPosition == null ? row.LagerPlatzID : MdeBelegPosition.LagerPlatzID,
                                MultiPosVorschlag = 0
                            }, true);
                        }

                        // Returns true even when the row is not found, so the scan is not parsed
                        // as a location.
                        return true;
                    }
                    else if (response.Versandeinheit != null)
                    {
                        // The input is rewritten with "00", the GS1 application identifier for
                        // SSCC, so the parser below takes the SSCC branch.
                        Kurzbezeichnung = string.Format("00{0}", response.Versandeinheit);

                        if (response.Belegjahr != null)
                        {
                            forceBelegjahr = response.Belegjahr;
                        }
                    }
                    else if (response.LagerPlatzID != null)
                    {
                        // The input is replaced by the location ID, which is then searched like a
                        // typed location.
                        Kurzbezeichnung = $"{response.LagerPlatzID}";
                    }
                }

                BarCodeResult barCodeResult = await ScannerInputService.Parse(ScanField.Lagerplatz, Kurzbezeichnung, MdeBuilder.MdeBelegart);

                if (barCodeResult.ContainsKey("SSCC"))
                {
                    string strVeNumber = barCodeResult["SSCC"];

                    // A non-numeric SSCC ends the scan with false and no message.
                    if (!long.TryParse(strVeNumber, out long lVeNumber))
                    {
                        return false;
                    }

                    if (await HandleNveInput(lVeNumber, forceBelegjahr))
                    {
                        // PositionsCreated and related flags change only after a shipping unit has
                        // been added successfully.
                        MdeBelegPosition.ScanValue = value;
                        OnPropertyChanged(nameof(PositionsCreatedVisible));
                        OnPropertyChanged(nameof(PositionsCreated));
                        OnPropertyChanged(nameof(ShowMaxPositionsReached));
                        return true;
                    }

                    Kurzbezeichnung = null;
                    return false;
                }
                else
                {
                    // Without a NatoStockNumber element, the whole (possibly rewritten) input is
                    // used as the search text.
                    string natoStockNumber = barCodeResult.ContainsKey("NatoStockNumber") ? barCodeResult["NatoStockNumber"] : Kurzbezeichnung;

                    LagerplatzDataProvider lagerplatzDataProvider = new LagerplatzDataProvider(Navigation);
                    LagerplaetzeItem item = await lagerplatzDataProvider.SearchAsync(1, 1000, natoStockNumber, false);

                    if (item == null)
                    {
                        ShowError(string.Format(AppResources.ErrorLagerplatzFailedToInit, Kurzbezeichnung));
                        Kurzbezeichnung = "";
                        return false;
                    }

                    bool result_setlgpl = await SetLagerplatz(MdeBelegPosition, item);

                    if (!result_setlgpl)
                    {
                        return false;
                    }

                    if (MdeBelegPosition.ArtikelItem != null)
                    {
                        MdeBelegPosition.ScanValue = value;

                        MengePosition mengen = await MengenVorschlagHandlerPps.SuggestMenge(MdeBuilder, MdeBelegPosition);
                        // A negative base quantity means no suggestion, so Menge is left
                        // unchanged. Zero is still applied.
                        if (mengen != null && mengen.MengeBasis >= 0)
                        {
                            Menge = MdeBelegPosition.MengenCalculator.GetMenge(mengen.MengeBasis, MdeBelegPosition.MengeArt.GetValueOrDefault()).ToString();
                        }
                    }
                }
            }
            catch (BarCodeParserException ex)
            {
                ShowError($"{AppResources.ErrorInvalidInput} {ex.Message}");
                result = false;
            }
            catch (Exception e)
            {
                ShowError(e.Message ?? "");
                result = false;
            }
            finally
            {
                if (ownsInput)
                {
                    _inLpInput = false;
                }
                // The short delay lets the scan's UI updates settle before the bindings are
                // refreshed and focus is reset.
                await Task.Delay(100);
                OnPropertyChanged(nameof(MdeBelegPosition));
                OnPropertyChanged(nameof(VeNummerReadonly));
                SetFocus?.Invoke(null);
            }

            return result;
        }
#endif

        /// <summary>
        /// Submit data
        /// </summary>
        /// <returns>Task</returns>
#if OTHER_VERSION // other version: PosPickunitTransfer/PosKommSn, LadungstraegerItem.LadungstraegerArt, SaveBeleg(BelegSaveMode) exist nowhere; nothing calls Submit
        public async Task Submit(PositionsTyp mdePositionsType, string saveMode = null)
        {
            try
            {
                // In online production mode, submitting does nothing.
                if (MdeBuilder.InOnlineProduktionMode)
                {
                    return;
                }

                // The first submit only starts picking. A second submit closes the unit. PosVbEnde
                // closes a compound directly, without starting.
                if (!_inKommProcess && mdePositionsType != PositionsTyp.PosVbEnde)
                {
                    MdeBuilder.StartKommissionierung();
                    _inKommProcess = true;
                    SetFocus?.Invoke(null);
                    return;
                }

                MdeBelegPosition mybel = MdeBuilder.MdeBeleg.Positionen.LastOrDefault();

                // If the last position is a pick-unit transfer, it is discarded and the picking
                // process ends without creating a load carrier.
                if (mybel?.PosType == PositionsTyp.PosPickunitTransfer)
                {
                    MdeBuilder.MdeBeleg.Positionen.Remove(mybel);
                    _inKommProcess = false;
                    ShowOnlineKomm = MdeBuilder.MdeBelegart.OnlineKommissionierungModus == 2 ||
                                     MdeBuilder.MdeBelegart.OnlineKommissionierungModus == 4;
                    SetFocus?.Invoke(null);
                    return;
                }

                string captionButton = mdePositionsType == PositionsTyp.PosVbEnde ? AppResources.CaptionVerbundEnde : AppResources.CaptionVeAbschliessen;

                OnlineKommNveRequiredMode onlineKommNveMode =
                    (OnlineKommNveRequiredMode)MdeBuilder.MdeBelegart.GetProperty<short>(10048);

                // A picking unit (PosKommSn) uses the plain default carrier type. Everything else
                // uses the master default.
                string defaultLT = mdePositionsType == PositionsTyp.PosKommSn ? MdeBuilder.MdeBelegart.DefaultLadungstraeger : MdeBuilder.MdeBelegart.DefaultLadungstraegerMaster;

                if (onlineKommNveMode == OnlineKommNveRequiredMode.AutoCreateNve)
                {
                    // With no default type configured, a blank item is passed. With a configured
                    // type that is not in the list, FirstOrDefault yields null instead.
                    LadungstraegerItem selectedItem = new LadungstraegerItem();

                    if (!string.IsNullOrWhiteSpace(defaultLT))
                    {
                        LadungstraegerDataProvider provider = new LadungstraegerDataProvider(Navigation);
                        IEnumerable<LadungstraegerItem> list = await provider.Get();

                        if (list != null)
                        {
                            if (list.Any())
                            {
                                selectedItem = list.FirstOrDefault(x => x.LadungstraegerArt == defaultLT);
                            }
                        }
                    }

                    // Auto mode always creates exactly one shipping unit with no reference.
                    await AddKommissionierungEnde(null, selectedItem, 1, mdePositionsType);
                }
                else
                {
                    KommissionierungEndePage page = new KommissionierungEndePage(MdeBuilder, mdePositionsType, captionButton, TitleCaption2, defaultLT, onlineKommNveMode)
                    {
                        AddKommisionierungEnde = async (reference, selectedLT, veAnzahl) => await AddKommissionierungEnde(reference, selectedLT, veAnzahl, mdePositionsType)
                    };

                    await Navigation.PushAsync(page);

                    // The page's result is cast to bool?. A null or false result means the user
                    // cancelled, so nothing is saved.
                    object result = await page.ClosedTask;
                    bool? submitted = (bool?)result;

                    if (submitted == null || !submitted.Value)
                    {
                        return;
                    }

                    page = null;
                }

                // Saving happens only in modes 3 or 4, and only when closing a picking unit, not a
                // compound.
                if ((MdeBuilder.MdeBelegart.OnlineKommissionierungModus == 3 || MdeBuilder.MdeBelegart.OnlineKommissionierungModus == 4) && mdePositionsType == PositionsTyp.PosKommSn)
                {
                    await SaveBeleg(BelegSaveMode.KommVerbundEnde);
                }

                SetFocus?.Invoke(null);
            }
            finally
            {
                // The finally block runs on every exit, including the early returns, so buttons
                // and labels always reflect the new state.
                OnPropertyChanged(nameof(SaveEnabled));
                OnPropertyChanged(nameof(SubmitColor));
                OnPropertyChanged(nameof(ShowFinishedLabelPosition));
                OnPropertyChanged(nameof(ShowFinishedLabelOnlineKomm));
                OnPropertyChanged(nameof(ShowFinishedLabelSaveBeleg));
                OnPropertyChanged(nameof(OnlineKommBezeichnung));
                OnPropertyChanged(nameof(ShowOnlineKommMaster));
                OnPropertyChanged(nameof(PositionsCreated));
                OnPropertyChanged(nameof(PositionsCreatedVisible));
                OnPropertyChanged(nameof(ShowMaxPositionsReached));
                OnPropertyChanged(nameof(ShowOnlineProdStart));
                OnPropertyChanged(nameof(ShowOnlineProdEnde));
                OnPropertyChanged(nameof(OnlineProdBezeichnung));
            }
        }
#endif
    }
}
