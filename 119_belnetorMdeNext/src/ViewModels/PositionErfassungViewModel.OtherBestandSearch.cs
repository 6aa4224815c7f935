using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using belnetor.Mde.Next.Behaviors;
using belnetor.Mde.Next.Builders;
using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.DataProviders;
using belnetor.Mde.Next.Resources;
using belnetor.Mde.Next.Services;
using belnetor.Mde.Next.Validators;
using Dapper;
using Microsoft.Extensions.Logging;
using MvvmHelpers.Commands;
using Rg.Plugins.Popup.Services;
using Xamarin.Essentials;
using Xamarin.Forms;
using Plugin.Connectivity;
using System.Runtime.CompilerServices;

namespace belnetor.Mde.Next.ViewModels
{
    public partial class PositionErfassungViewModel : MdeBaseViewModel
    {
        /// <summary>
        /// Handles a GS1 label only when it carries article, batch, best-before date, weight and
        /// quantity together. Returns true once the label is consumed, even when an error was
        /// shown; false means the label was not of this kind and the caller may try another lookup.
        /// </summary>
#if OTHER_VERSION // other version: needs members that exist nowhere; nothing calls SearchGS1LabelChargenInBestand
        public async Task<bool> SearchGS1LabelChargenInBestand(BarCodeResult result)
        {
            decimal? menge = result.GetMenge;
            decimal? gewicht = result.GetGewicht;
            if (
                result.ContainsKey("Artikelnummer")
                && result.ContainsKey("Chargenummer")
                && result.ContainsKey("Mindesthaltbarkeitdatum")
                && gewicht != null//S
                && menge != null//30
                )//GS1
            {
                ArtikelItem artikelItem = await new ArtikelDataProvider(Navigation).Get(result["Artikelnummer"]);

                if (artikelItem == null)
                {
                    ShowError(string.Format(AppResources.ErrorArtikelEanNveFailedToInit, VENummer));
                    VENummer = null;
                    return true;
                }
                bool eventIsValid = await this.MdeBuilder.ValidateEvent(BelegartenSubmitEvents.SubmitArtikel, artikelItem.Artikelnummer, MdeBelegPosition);

                if (!eventIsValid)
                {
                    VENummer = null;
                    return true;
                }

                // The stored place of the current line is used when the document already has lines
                // or is an inventory; the next line restores it when it was set, so the place from
                // the line is kept in both cases.
                LagerplaetzeItem lagerplatz = !(!this.MdeBuilder.MdeBeleg.Positionen.Any() && !this.MdeBuilder.MdeBelegart.IstInventurBool) ? MdeBelegPosition.Lagerplatz : null;
                if (lagerplatz == null && MdeBelegPosition.Lagerplatz != null) lagerplatz = MdeBelegPosition.Lagerplatz;

                // Only the first variant of the article is taken, so the article must have at
                // least one variant.
                bool isArtikelInitalized = await SetArtikel(artikelItem, artikelItem.Varianten[0], lagerplatz);

                if (!isArtikelInitalized)
                {
                    await SuggestNextPosition(new SuggestPositionBehavior() { LagerplatzIdStartPoint = MdeBelegPosition.Lagerplatz?.PlatzID ?? 0, MultiPosVorschlag = 0 }, false);
                    return true;
                }

                //Take the current Einheititem
                MengeneinheitenItem einheit = MengeneinheitenData.Get(SettingsService.LocalConnection, null, MdeBelegPosition.Mengeneinheit);
                MengeneinheitenItem einheitBasis = MengeneinheitenData.Get(SettingsService.LocalConnection, null, MdeBelegPosition.MengeBasiseinheit);


                decimal? mengeFromLabels = menge;
                decimal? gewichtFromLabel = gewicht;

                // For a weight unit the quantity comes from the label weight times the conversion
                // factor, otherwise from the label count. Example: weight 12.5 with factor 1000
                // gives 12500.
                MdeBelegPosition.Menge = einheit.IstGewichtseinheit ? gewichtFromLabel * einheit.Umrechungsfaktor : mengeFromLabels;
                if (einheitBasis.IstGewichtseinheit && gewichtFromLabel > 0)
                {
                    // When the base unit is a weight, the base amount comes straight from the
                    // label weight and the conversion ratio is derived from it; this divides by
                    // Menge, so a zero quantity from the label would fail here.
                    MdeBelegPosition.MengeBasis = gewichtFromLabel * einheitBasis.Umrechungsfaktor;
                    MdeBelegPosition.MengeUmrechnung = MdeBelegPosition.MengeBasis / MdeBelegPosition.Menge;
                }
                else
                {
                    MdeBelegPosition.MengeBasis = MdeBelegPosition.MengenCalculator.GetMengeBasis(MdeBelegPosition.Menge.GetValueOrDefault(), MdeBelegPosition.MengeArt.GetValueOrDefault(), false);
                }

                // Any earlier references on the line are dropped so the label defines exactly one
                // reference with the new amounts.
                MdeBelegPosition.Referenzen.Clear();

                MdeBelegPositionReferenz referenz = new MdeBelegPositionReferenz
                {
                    Parent = MdeBelegPosition,
                    Menge = MdeBelegPosition.Menge,
                    MengeBasis = MdeBelegPosition.MengeBasis
                };

                this.MdeBelegPosition.Referenzen.Add(referenz);

                ChargenHelper chargenHelper = new ChargenHelper();
                List<ChargeBestandItem> chargen = await chargenHelper.GetChargenBestand4MdeBelegPosition(this.MdeBuilder, MdeBelegPosition, MdeBelegPosition.MengeBasis.GetValueOrDefault());

                // The batch field is read as an integer article batch id; a non-numeric batch
                // value makes Convert throw here.
                IOrderedEnumerable<ChargeBestandItem> chargeBestaende = chargen.Where(a => a.ChargeArtikelId == Convert.ToInt32(result["Chargenummer"]))
                                                                        .OrderBy(a => a.Verfallsdatum);

                //Charge needs to exist in Bestand or create with Warning. Currently Error
                if (this.MdeBuilder.MdeBelegart.Bestandswirkung < 0 && (short?)MdeBelegPosition.Chargenpflicht == 3 && !chargeBestaende.Any())
                {
                    ShowError(string.Format(AppResources.ErrorChargeNotInBestand, result["Chargenummer"]));
                    Menge = MdeBelegPosition.MengeBasis.ToString();
                    return true;
                }

                // Every matching stock batch, earliest expiry first, must pass all three
                // validations; the first failure ends the entry without adding the batch.
                foreach (var item in chargeBestaende)
                {
                    //validera Artikel + Charge
                    bool tuple0 = await this.MdeBuilder.Validator.Validate(new Tuple<ArtikelItem, ChargeBestandItem>(MdeBelegPosition.ArtikelItem, item));

                    //validera Artikel + Position + LE
                    if (tuple0 &&
                        await this.MdeBuilder.Validator.Validate(new Tuple<MdeBelegPosition, ChargeBestandItem>(MdeBelegPosition, item)) &&
                        //validera Miste Pos + HU/Charge
                        await this.MdeBuilder.Validator.Validate(new Tuple<MdeBelegPosition, ChargeBestandItem, decimal>(MdeBelegPosition, item, MdeBelegPosition.MengeBasis.GetValueOrDefault())))
                    {
                        continue;
                    }

                    //an error has occured
                    Menge = MdeBelegPosition.MengeBasis.ToString();
                    return true;
                }

                referenz.Chargen.Add(new MdeBelegPositionReferenzCh()
                {
                    Charge = result["Chargenummer"],
                    Verfallsdatum = result.ChargeMHD,
                    Menge = MdeBelegPosition.MengeBasis
                });

                if (ColliHelper.IsColliErfassung(MdeBuilder, MdeBelegPosition))
                {
                    // The label quantity is taken as the number of boxes; the cast drops any
                    // fraction.
                    int anzahlColli = (int)mengeFromLabels;
                    if (anzahlColli > 0 && gewichtFromLabel > 0)
                    {
                        // Each box gets the weight split evenly, rounded to three decimals.
                        decimal mengeColli = Math.Round(gewichtFromLabel.GetValueOrDefault() / anzahlColli, 3);
                        for (int i = 0; i < anzahlColli; i++)
                        {
                            MdeBelegPositionReferenzColli colliRef = new MdeBelegPositionReferenzColli()
                            {
                                GRAI = Guid.NewGuid().ToString(),
                                Menge = mengeColli,
                                Charge = result["Chargenummer"]
                            };
                            // The last box takes the remainder so the box weights add up exactly
                            // to the label weight. Example: 10 over 3 boxes gives 3.333, 3.333 and
                            // 3.334.
                            if (i == anzahlColli - 1)
                                colliRef.Menge = gewichtFromLabel - ((decimal)i * mengeColli); //Das kann ja vorkommen, dass die Mengerundung trotzdem eine Differentz ergibt.
                            referenz.Collies.Add(colliRef);
                        }
                    }
                }

                // The line is completed before a new one is suggested, starting from the current
                // place.
                await AfterPositionErfassungDone();
                await SuggestNextPosition(new SuggestPositionBehavior() { LagerplatzIdStartPoint = MdeBelegPosition.Lagerplatz?.PlatzID ?? 0, MultiPosVorschlag = 0 }, false);
                return true;
            }

            return false;
        }
#endif


        /// <summary>
        /// Prüft ob das übergebene Barcoderesultat von Google BarcodeScanner in der DB gespeichert ist, wenn ja wird es zugebucht
        /// </summary>
        /// <param name="result"></param>
        /// <returns></returns>
#if OTHER_VERSION // other version: BarCodeResult.GetCode, LagerParameter, OrderID, a 4-argument SetArtikel exist nowhere; nothing built calls SearchPalletInBestand
        public async Task<bool> SearchPalletInBestand(BarCodeResult result)
        {
            // Only the first pallet found in stock for the scanned code is used.
            PalettenItem palItem = new PalettenDataProvider(MdeBuilder)
                .GetPalettenInBestand(MdeBelegPosition, result.GetCode).FirstOrDefault();
            return await this.SearchPalletInBestand(palItem, false);
        }

        /// <summary>
        /// Prüft ob die übergebene Palette im Bestand ist, wenn ja wird sie zugebucht
        /// </summary>
        /// <param name="palItem"></param>
        /// <param name="forceAdd"></param>
        /// <returns></returns>
        public async Task<bool> SearchPalletInBestand(PalettenItem palItem, bool forceAdd)
        {
            //palItem Quelle ist Palettenbestand bis jetzt
            if (palItem != null)
            {
                // Existing lines for the same article are looked at only for stock effects above
                // outgoing and when the place is not a mixed-article place.
                if (MdeBuilder.MdeBelegart.Bestandswirkung > (int)MdeBestandswirkung.Abgang && this.MdeBelegPosition.Lagerplatz.AbcArtikelKomp != (short)LagerplatzABCArtikel.Mischartikel)
                {
                    List<MdeBelegPosition> existingPositions = MdeBuilder.MdeBeleg.Positionen.Where(p => p.Artikelnummer == palItem.Artikelnummer).ToList();
                    // If the Position to add is already on the list of MdeBelegPositions
                    if (existingPositions.Any() && !forceAdd)
                    {
                        // With several matching lines the user picks one; the pick is then added
                        // again with forceAdd set, so this branch is not re-entered.
                        if (existingPositions.Count > 1)
                        {
                            // Cancelling the selection stops the booking.
                            MdeBelegPosition select = await Navigation.PushPopupAsync<MdeBelegPosition, SelectPalettenPositionListViewModel>();
                            if (select != null)
                            {
                                await this.SearchPalletInBestand(palItem, true);
                            }
                            else
                            {
                                return false;
                            }
                        }
                        else // bereits genau ein Eintrag für Bestimmten Lagerplatz
                        {
                            bool isValid = await MdeBuilder.Validator.Validate(new Tuple<Tuple<MdeBelegPosition, PalettenItem>, MdeBelegPosition>(new Tuple<MdeBelegPosition, PalettenItem>(MdeBelegPosition, palItem), existingPositions[0]));
                            if (isValid == false)
                            {
                                return false;
                            }

                            bool start_quit_mode = false;
                            // In an inventory, a pallet on the same place with the same quantity,
                            // or any pallet when the start/quit mode allows it, keeps the current
                            // line instead of switching to the existing one.
                            if ((bool)this.MdeBuilder.MdeBelegart.IstInventurBool && ((palItem.LagerplatzStart == existingPositions[0].Lagerplatz.PlatzID && palItem.Menge == existingPositions[0].Menge) || this.MdeBelegart.InventurStartQuitMode == (short)InventurStartQuitMode.AnyPalettePosition))
                            {
                                start_quit_mode = true;
                            }

                            if (!start_quit_mode)
                                MdeBuilder.MdeBelegPosition = existingPositions[0];
                        }
                        return true;
                    }
                }
                // Modus 2 einfacher Modus, der nur nach Artikel arbeitet.

                if ((bool)MdeBelegart.IstInventurBool == false && 
                    (bool)this.SettingsService.LagerParameter.PALETTENSUCHE_OHNE_LAGERPLATZ == false)
                {
                    // The order id is taken from the pallet only for goods receipt with a
                    // non-empty link key; otherwise it is cleared.
                    string purchaseOrderId = null;
                    if(this.MdeBuilder.MdeBelegart.IstWareneingangBool && palItem.BestellbeleginfoArtikelBemerkung != null && !string.IsNullOrEmpty(palItem.BestellbeleginfoArtikelBemerkung.LinkKey))
                    {
                        purchaseOrderId = palItem.BestellbeleginfoArtikelBemerkung.LinkKey;
                    }
                    // A mismatch with the line's current order id is only reported; the new id is
                    // still stored below.
                    bool isValid = await MdeBuilder.Validator.Validate(new Tuple<PalettenItem, string>(palItem, MdeBelegPosition.OrderID));
                    if (isValid == false)
                    {
                        ShowError(string.Format(AppResources.ErrorOrderIdChanged
                            , MdeBelegPosition.OrderID, palItem.BestellbeleginfoArtikelBemerkung.LinkKey));
                    }
                    MdeBelegPosition.OrderID = purchaseOrderId;
                }
                //Wir müssen Lagerplatz mitgeben, da dieser nicht zwingend aus dem Wauza selbst ist.
                return await this.SetArtikel(MdeBelegPosition.ArtikelItem, MdeBelegPosition.ArtikelItem.Varianten.First(), MdeBelegPosition.Lagerplatz, palItem);
            }
            return false;
        }
#endif
    }
}
