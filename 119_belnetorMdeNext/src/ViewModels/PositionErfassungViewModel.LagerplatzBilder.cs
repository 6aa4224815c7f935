using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Threading.Tasks;
using belnetor.Mde.Next.Builders;
using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.DataProviders;
using belnetor.Mde.Next.Services;
using belnetor.Mde.Next.Views;
using Xamarin.CommunityToolkit.ObjectModel;
using Xamarin.Forms;
using Rg.Plugins.Popup.Services;
using belnetor.Extensions.DataSync;

namespace belnetor.Mde.Next.ViewModels
{
    public partial class PositionErfassungViewModel : MdeBaseViewModel
    {
        async Task LoadLagerplatz()
        {
            try
            {
                ChangeBarBackgroundColor(null);

                LagerplaetzeItem lagerplatz = await new LagerplatzDataProvider(this.Navigation).SearchAsync(1, 1000, this.Kurzbezeichnung, true);

                await SetLagerplatz(this.MdeBelegPosition, lagerplatz, false);

                if (this.MdeBelegPosition.ArtikelItem != null)
                {
                    MengePosition mengePosition = await MengenVorschlagHandlerPps.SuggestMenge(MdeBuilder, this.MdeBelegPosition);

                    // A suggestion below zero is ignored, so Menge keeps its current text. Zero
                    // still sets the field. MengeBasis is converted into the position's quantity
                    // type before display.
                    if (mengePosition != null && mengePosition.MengeBasis >= 0)
                        this.Menge = this.MdeBelegPosition.MengenCalculator.GetMenge(mengePosition.MengeBasis, this.MdeBelegPosition.MengeArt.GetValueOrDefault(), false).ToString();
                }
            }
            catch (Exception exc)
            {
                ShowError(exc.Message);
            }
        }

#if OTHER_VERSION // other version: needs members that exist nowhere; nothing calls Zielpaletteerfassung
        async Task Zielpaletteerfassung()
        {
            try
            {
                // A typed quantity that differs from the stored one is committed first, and target
                // pallet capture does not start on this call. Only an empty or unchanged quantity
                // enters pallet capture.
                if (!string.IsNullOrWhiteSpace(Menge) && Menge != MdeBelegPosition.Menge.ToString())
                {
                    HandleMengeInputCommand.Execute(null);
                }
                else
                {
                    ChangeBarBackgroundColor(null);
                    await HandleOnlineKommissionierungMode(MdePositionsType.Palettenzielerfassung);
                }
            }
            catch (Exception exc)
            {
                ShowError(exc.Message);
            }
        }
#endif

#if OTHER_VERSION // other version: needs members that exist nowhere; nothing calls Zielpaketerfassung
        async Task Zielpaketerfassung()
        {
            try
            {
                ChangeBarBackgroundColor(null);
                await HandleOnlineKommissionierungMode(MdePositionsType.Paketierung);
            }
            catch (Exception exc)
            {
                ShowError(exc.Message);
            }
        }
#endif

        async Task HandleImages()
        {
            try
            {
                var imagesPage = new MdeBelegeBilderPage(MdeBuilder.MdeBeleg, MdeBelegPosition, SettingsService);

                // Without an article number, the photo page opens in load-carrier mode instead of
                // article mode.
                imagesPage.SetModeCommand.Execute(string.IsNullOrWhiteSpace(MdeBelegPosition?.Artikelnummer) ? BildMode.Ladungsträger : BildMode.Artikel);

                await Navigation.PushAsync(imagesPage);

                // Waits until the photo page is closed, so the photo count and visibility are
                // refreshed only after the user finishes there.
                await imagesPage.ClosedTask;

                OnPropertyChanged(nameof(BilderVisible));
                OnPropertyChanged(nameof(BilderCount));
            }
            catch (Exception exc)
            {
                ShowError(exc.Message);
            }
        }

#if OTHER_VERSION // other version: needs members that exist nowhere; nothing calls ChangeVisibilityBelegKopfLayout
        void ChangeVisibilityBelegKopfLayout()
        {
            if (ShowMdeBelegKopf)
            {
                ShowMdeBelegKopfInfo();
            }
            else
            {
                HideMdeBelegKopfInfo();
            }
        }
#endif

#if OTHER_VERSION // other version: needs members that exist nowhere; nothing calls PositionChanged
        void PositionChanged()
        {
            if (MdeBelegPosition != null)
            {
                // Load-carrier buttons require a linked carrier and a non-offline service
                // environment.
                ButtonEnabled = MdeBelegPosition.IsLinkedToLoadingEuipment && MobileApiService.Settings.ServiceEnviromentType != ServiceEnviromentTypeEnum.Offline;

                //check MdeBinPickUp
                if (SysInfo.MdeBinPickupMode != 0 && (SysInfo.MdeBinPickupMode == BinPickupModeType.Enabled || MdeBelegPosition.RuleIsBinPickupSelection()))
                {
                    if (MdeBelegPosition.LadungstraegerItem != null)
                    {
                        if (SysInfo.MdeBinPickupMode == BinPickupModeType.Enabled)
                        {
                            if (MdeBelegPosition.RuleLadungstraegerNeedsToBeDecomissioned())
                            {
                                // In bin-pickup mode, when the position's load carrier must be
                                // decommissioned, the target carrier number is taken from the
                                // first bin-pickup position in the same USER_BinPickupSet. If
                                // there is no such position, the position's own carrier number is
                                // used. The filter only null-checks the other positions' field, so
                                // the current position must also carry USER_BinPickupSet.
                                MdeBelegPosition mdeBelegPosition = this.MdeBuilder?.Belegpositionen?.Where(p => p.UserDefinedFields["USER_BinPickupSet"] != null &&
                                p.UserDefinedFields["USER_BinPickupSet"].GetValue<int>() == MdeBelegPosition.UserDefinedFields["USER_BinPickupSet"].GetValue<int>() &&
                                p.RuleIsBinPickup()).FirstOrDefault();

                                if (mdeBelegPosition != null)
                                {
                                    MdeBelegPosition.ZielLadungstraegerItem.LadungstraegerNummer = mdeBelegPosition.LadungstraegerItem.LadungstraegerNummer;
                                }
                                else
                                {
                                    MdeBelegPosition.ZielLadungstraegerItem.LadungstraegerNummer = MdeBelegPosition.LadungstraegerItem.LadungstraegerNummer;
                                }
                            }

                            // Picks a target location: it keeps ZiellagerplatzID only if that ID
                            // appears in LagerPlatzeBestand, and otherwise falls back to the
                            // source location. A null or zero ID counts as unset.
                            if (MdeBelegPosition.RuleIsBinPickupSelection() && MdeBelegPosition.RuleZiellagerplatzNeedsUpdate())
                            {
                                if (MdeBelegPosition.ZiellagerplatzID != 0 && MdeBelegPosition.ZiellagerplatzID != null)
                                {
                                    LagerplaetzeItem ziellagerplatz = this.LagerPlatzeBestand?.Where(l => l.PlatzID == MdeBelegPosition.ZiellagerplatzID)?.FirstOrDefault();
                                    if (ziellagerplatz != null)
                                    {
                                        MdeBelegPosition.ZiellagerplatzID = ziellagerplatz.PlatzID;
                                        MdeBelegPosition.ZiellagerplatzKurzbezeichnung = ziellagerplatz.Kurzbezeichnung;
                                    }
                                    else
                                    {
                                        MdeBelegPosition.ZiellagerplatzID = MdeBelegPosition.LagerPlatzID;
                                        MdeBelegPosition.ZiellagerplatzKurzbezeichnung = MdeBelegPosition.Kurzbezeichnung;
                                    }
                                }
                                else
                                {
                                    MdeBelegPosition.ZiellagerplatzID = MdeBelegPosition.LagerPlatzID;
                                    MdeBelegPosition.ZiellagerplatzKurzbezeichnung = MdeBelegPosition.Kurzbezeichnung;
                                }
                            }
                        }
                    }
                }
            }
            else
            {
                ButtonEnabled = false;
            }

            // These property notifications are raised on every call, including when there is no
            // position, so the bindings re-evaluate after each change.
            OnPropertyChanged(nameof(UserStatusButtonLabelVisible));
            OnPropertyChanged(nameof(FinishPositionButtonLabelVisible));

            OnPropertyChanged(nameof(ShowLoadingEquipmentButtons));
            OnPropertyChanged(nameof(ShowToLoadingEquipmentButtons));

            OnPropertyChanged(nameof(ShowZielladungstraegerFrame));
            OnPropertyChanged(nameof(SetzielLadungstraegerButtonVisible));

            OnPropertyChanged(nameof(ShowFromSscc));
            OnPropertyChanged(nameof(ShowToSscc));

            OnPropertyChanged(nameof(ShowQuantityPickFrame));

            OnPropertyChanged(nameof(EmbargoDate));

            OnPropertyChanged(nameof(Menge));
        }
#endif

#if OTHER_VERSION // other version: needs members that exist nowhere; nothing calls CheckoutPalett
        void CheckoutPalett()
        {
            // A PPS pallet is only looked up when the position references a load carrier.
            // Otherwise the checkout falls back to the position's own carrier number.
            LadungstraegerItem ppsPalette = this.MdeBelegPosition.ReferenzTyp != ReferenzType.Ladungstraeger ? null :
                this.LadungstraegerDataProvider.GetAll(p =>
                    p.LadungstraegerNummer == this.MdeBelegPosition.ReferenzNummer
                    && p.Typ == (byte)LadungstraegerTypeEnum.PpsLadungstraeger
                ).FirstOrDefault();

            // With more than one load carrier on the position, the PPS pallet ID is not used even
            // if one was found, and the current carrier number is sent instead.
            if (ppsPalette == null || MdeBelegPosition.LadungstraegerItems.Count() > 1)
            {
                BarhandlerInputReceived("*PS*" + this.MdeBelegPosition.LadungstraegerItem.LadungstraegerNummer, false);
            }
            else
            {
                BarhandlerInputReceived("*PS*" + ppsPalette.PaletteID, false);
            }
        }
#endif

#if OTHER_VERSION // other version: needs members that exist nowhere; nothing calls DeassignPalett
        void DeassignPalett()
        {
            // Every position on the same carrier number is marked fulfilled. The "*PD*" input and
            // the offline-completion save run once per matching position.
            foreach (var belegPosition in MdeBuilder.Belegpositionen.Where(p => p.LadungstraegerItem != null && p.LadungstraegerItem.LadungstraegerNummer == this.MdeBelegPosition.LadungstraegerItem.LadungstraegerNummer))
            {
                BarhandlerInputReceived("*PD*" + this.MdeBelegPosition.PaletteID, false);

                belegPosition.Fullfilled = this.MdeBelegPosition.Fullfilled = true;
                this.MdeBelegPosition.UserStatusID = 0;
                SaveBeleg(BelegSaveMode.OfflineCompletion);
            }
        }
#endif

#if OTHER_VERSION // other version: EinheitenItem and its data provider exist nowhere, nothing calls GetEinheiten
        IEnumerable<EinheitenItem> GetEinheiten(MdeBelegPosition value)
        {
            // This call also replaces the current position with the one passed in.
            this.MdeBelegPosition = value;
            // When MengeAvailable is 0, packaging units match on the quantity reference's value.
            // This expects a Quantity reference to exist on the position. Otherwise only
            // packagings with quantity 1 match.
            MdeBelegPositionReferenz QuantityReference = this.MdeBelegPosition.Referenzen.Where(r => r.ReferenceType == ReferenceType.Quantity).FirstOrDefault();

            ArtikelItem itmArtikel = this.MdeBelegPosition.ArtikelItem;

            if (itmArtikel != null)
            {
                // Units whose ISO equals the article's base unit sort first. Because false sorts
                // before true in ThenBy, units matching the position's own ISO unit come after the
                // others within each group.
                IEnumerable<EinheitenItem> EinheitenList = this.EinheitenDataProvider.GetAll(
                    e => e.ArtikelID == this.MdeBelegPosition.ArtikelID
                    && ((e.Verpackungseinheit
                    && e.ArtikelVerpackungen.Where(
                        q => q.ArtikelID == this.MdeBelegPosition.ArtikelID
                        && q.Menge == (this.MdeBelegPosition.MengeAvailable == 0 ? (decimal)QuantityReference.Value : 1)
                        ).Any())
                    || e.Bestelleinheit || e.ISO == itmArtikel.ISOEinheit || e.ISO == itmArtikel.ISOGewicht || e.ISO == "PAL")).ToList()
                    .OrderByDescending(p => p.ISO == itmArtikel.ISOEinheit)
                    .ThenBy(p => p.ISO == this.MdeBelegPosition.ISOEinheit);

                return EinheitenList;
            }

            // Null rather than an empty list when the position has no article, so callers must
            // check for it.
            return null;
        }
#endif

#if OTHER_VERSION // other version: needs members that exist nowhere; nothing calls GetPal
        IEnumerable<LadungstraegerItem> GetPal()
        {
            return this.LadungstraegerDataProvider.GetAll(p =>
                            p.LadungstraegerNummer == this.MdeBelegPosition.ReferenzNummer
                            && p.Typ == (byte)LadungstraegerTypeEnum.PpsLadungstraeger
                        ).ToList();
        }
#endif

#if OTHER_VERSION // other version: needs members that exist nowhere; nothing calls LagerPalettevisible
        bool LagerPalettevisible
        {
            get
            {
                // All four conditions must hold: fulfilled, multi-pick, picking status, and not
                // offline.
                return this.MdeBelegPosition.Fullfilled
                && this.MdeBelegPosition.MehrfachPicken
                && this.MdeBelegPosition.UserStatusID == Constants.StatusIDPicking
                && MobileApiService.Settings.ServiceEnviromentType != ServiceEnviromentTypeEnum.Offline;
            }
        }
#endif

        /// <summary>
        /// Visibility if Verfallsdatum is there
        /// </summary>
        /// <returns>true if Verfallsdatum exists</returns>
#if OTHER_VERSION // other version: needs members that exist nowhere; nothing calls GetExistsExpiration
        public bool GetExistsExpiration()
        {
            // AbsatzLE documents never show expiry data, even when the header requests an expiry
            // check.
            return this.MdeBuilder.Belegkopf.BelegartMode != BelegartMode.AbsatzLE
                && this.MdeBuilder.Belegkopf.IsCheckExpiration;
        }
#endif

        /// <summary>
        /// Update the ChargeDatum if the Verfallsdatum is there and was not set
        /// </summary>
#if OTHER_VERSION // other version: needs members that exist nowhere; nothing calls UpdateVerfallsdatum
        public void UpdateVerfallsdatum()
        {
            if (this.MdeBuilder.Belegkopf.IsCheckExpiration)
            {
                // Assigns the earliest expiry date among the stock rows that have one. Rows
                // without a date sort first, so a FirstOrDefault over all rows could return null.
                if (this.ChargeBestandItems.FirstOrDefault(a => a.Verfallsdatum != null) != null)
                {
                    this.MdeBelegPosition.ChargeDatum = this.ChargeBestandItems.Where(a => a.Verfallsdatum != null).OrderBy(a => a.Verfallsdatum).Select(a => a.Verfallsdatum).FirstOrDefault();
                }
            }
        }
#endif

        /// <summary>
        /// Get the Exspirations from the Bestand
        /// </summary>
#if OTHER_VERSION // other version: needs members that exist nowhere; nothing calls GetExpirations
        public IEnumerable<ChargeBestandItem> GetExpirations()
        {
            // Without both an article and a storage location, an empty list is returned so callers
            // can enumerate the result without a null check.
            if (this.MdeBelegPosition.ArtikelItem != null && this.MdeBelegPosition.LagerPlatzItem != null)
            {
                return this.ChargeBestandItemDataProvider.GetAll(c => c.ArtikelID == this.MdeBelegPosition.ArtikelID && c.LagerPlatzID == this.MdeBelegPosition.LagerPlatzID);
            }
            else
            {
                return new List<ChargeBestandItem>();
            }
        }
#endif

        /// <summary>
        /// async void: any exception from the popup is not caught here.
        /// </summary>
#if OTHER_VERSION // other version: needs members that exist nowhere; nothing calls OpenProductInfo
        async void OpenProductInfo()
        {
            await PopupNavigation.Instance.PushAsync(new PositionInformationPopUp(this.MdeBelegPosition));
        }
#endif

#if OTHER_VERSION // other version: needs members that exist nowhere; nothing calls AssignLadungstraeger
        async void AssignLadungstraeger()
        {
            try
            {
            // The dialog's first button means the whole carrier is assigned. Any other result
            // clears the WholeLoadingEquipment flag.
            if (await Row2Dialog.Show
            (
                placeholder1: DisplayTexts.GetText("IsWholePalett"),
                button1Text: DisplayTexts.GetText("True"),
                placeholder2: DisplayTexts.GetText("NotWholePalett"),
                button2Text: DisplayTexts.GetText("False"),
                navigation: Navigation
            ))
            {
                this.MdeBelegPosition.WholeLoadingEquipment = true;
            }
            else
            {
                this.MdeBelegPosition.WholeLoadingEquipment = false;
            }

            await HandleOnlineKommissionierungMode(MdePositionsType.Palettenkommissionierung);
            }
            catch (Exception exc)
            {
                ShowError(exc.Message);
            }
        }
#endif

#if OTHER_VERSION // other version: needs members that exist nowhere; nothing calls DisassignLadungstraeger
        async void DisassignLadungstraeger()
        {
            LadungstraegerItem ladungstraegerItem = this.MdeBelegPosition.ReferenzTyp == ReferenzType.Ladungstraeger ? this.LadungstraegerDataProvider.GetAll(p =>
                            p.LadungstraegerNummer == this.MdeBelegPosition.ReferenzNummer
                            && p.Typ == (byte)LadungstraegerTypeEnum.PpsLadungstraeger).FirstOrDefault() : null;

            // A single PPS carrier goes through the decommissioning scan. Every other case,
            // including more than one carrier on the position, goes through the ordinary barcode
            // handler. Both paths set the position type first.
            if (ladungstraegerItem == null || ladungstraegerItem.Typ != (byte)LadungstraegerTypeEnum.PpsLadungstraeger || MdeBelegPosition.LadungstraegerItems.Count() > 1)
            {
                this.MdeBelegPosition.PositionsTyp = MdePositionsType.Palettenkommissionierung;
                RfidDialog.Show(Translator.GetText("BarcodeScannen"), handler: (object a) => BarhandlerInputReceived((string)a, false));
            }
            else
            {
                this.MdeBelegPosition.PositionsTyp = MdePositionsType.Palettenkommissionierung;
                RfidDialog.Show(Translator.GetText("BarcodeScannenPixelbee"), handler: async (object a) => await HandleDeCommissionning((string)a));
            }
        }
#endif
    }
}
