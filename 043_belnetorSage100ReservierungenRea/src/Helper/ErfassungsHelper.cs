/*
 * Keeps stock reservations for the lines of a sales order document while it is being entered.
 * Dialog texts, the lot list and chosen reserve quantities are held in each line's GARRITIX
 * properties and written to the database only on request. PrepareAbfPositionInfo fills the
 * captions and the flattened component list, and it must run first: the component methods read the
 * element count it writes and match the selected component against keys in the same
 * parent::variant::article::variant format. PrepareAbfPositionReservierungenInfo loads the lots,
 * optionally auto-allocates them and sets the dirty flag that
 * ExecuteReservierungenAbfBelegPosition checks before saving. BelegProxyLoad stores a loaded copy
 * of each reservation list, which the discard methods later restore.
 */
using belnetor.Sage100.Integration;
using belnetor.Sage100.Integration.Telrirel;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Reservierung.Const;
using static belnetor.Sage100.Integration.Reservierung.Const.Enums;
using belnetor.Sage100.Integration.Reservierung.Data;
using belnetor.Sage100.Integration.Reservierung.Helper;
using belnetor.Sage100.Integration.Reservierung.Items;
using static belnetor.Sage100.Integration.Tools;
using belnetor.Shared.Data;
using belnetor.Shared.Data.Data;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Data.Entities.Main;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Pps.Fertigungsauftrag.Helpers;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.OfficeLine.Wawi.Tools;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using Renlarex.Core.Data;
using ArtikelMengenart = Renlarex.OfficeLine.Data.Entities.ArtikelMengenart;

namespace belnetor.Sage100.Reservierungen.RealTimeData.Helper
{
    using DataSchemaHelper = belnetor.Shared.Data.Data.DataSchemaHelper;
    /// <summary>
    /// Static helpers for order entry that keep stock reservations in the line's GARRITIX properties and
    /// write them to the database. A line of type Variante is not reserved itself; its leaf
    /// bill-of-materials components are, found by recursing through nested Variante nodes.
    /// </summary>
    public static class ErfassungsHelper
    {
        public static List<BelegPosition> GetSelectedBelegPositionen(Beleg beleg)
        {
            // A line counts as selected only if its Bag has an IsSelected entry that converts to
            // true. A missing IsDeleted entry counts as not deleted, so only an explicit true
            // IsDeleted excludes a selected line.
            return beleg.Positionen.Where(p => p.Bag.ExistParameter("IsSelected") &&
                                 Renlarex.Core.Tools.ConversionHelper.ToBoolean(p.Bag.ShortValues["IsSelected"]) &&
                                 (!p.Bag.ExistParameter("IsDeleted") || !Renlarex.Core.Tools.ConversionHelper.ToBoolean(p.Bag.ShortValues["IsDeleted"]))).ToList();
        }

        /// <summary>
        /// Fills the GARRITIX fields for one line that the reservation dialog shows: document and line
        /// captions, the needed/selected/open hint, batch obligation, and the flattened list of
        /// leaf components. Exceptions are logged and rethrown unchanged.
        /// </summary>
        public static void PrepareAbfPositionInfo(Mandant mandant, Beleg beleg, BelegPosition pos, Reservierungen.ReservierungErfassung.ReservierungenErfassungsParameter resParameter)
        {
            try
            {
                // Caption such as "Auftrag 4711 - 10000 MUELLER", built from the document type's
                // report label, number, account and matchcode.
                var belegInfo = string.Format("{0} {1} - {2} {3}", beleg.Belegart.BezeichnungReport, beleg.Belegnummer, beleg.A0Konto, beleg.A0Matchcode);
                // Passing false here means customer analyses are not checked. The list is used
                // only for summing the reserve quantities already chosen.
                var resInfoList = ReservierungInfoDataAbf.Get(mandant, pos, false);
                var artItem = ArtikelData.Get(mandant.MainDevice.RealConnection(), mandant.MainDevice.RealTransaction(), mandant.Id, pos.Artikelnummer, true);
                var mCalc = new MengenCalculator(artItem);
                // Converts the base quantity into the UZ quantity type through the article's
                // MengenCalculator. This value is the "needed" figure everywhere below.
                var mengeBasisAuftrag = mCalc.GetMenge(pos.MengeBasis, belnetor.Shared.FromSage.ArtikelMengenart.UZ, false);
                var mengeAuftrag = mengeBasisAuftrag.ToString($"N{pos.MengeLagerNks}", CultureInfo.CurrentUICulture);
                // A conversion factor of 0 is replaced by 1 so the divisions below cannot throw.
                // Example: MengeBasis 24, trade factor 6 and packaging factor 2 give 4 trade units
                // and 2 packages.
                var umrechnungsfaktorHv = pos.UmrechnungsfaktorHandelME != 0 ? pos.UmrechnungsfaktorHandelME : 1;
                var umrechnungsfaktorVp = pos.VKUmrechnungsfaktorVerpackungsME != 0 ? pos.VKUmrechnungsfaktorVerpackungsME : 1;
                var mengeAuftragHandel = pos.MengeBasis / umrechnungsfaktorHv;
                var mengeAuftragVerpackung = pos.MengeBasis / umrechnungsfaktorHv / umrechnungsfaktorVp;
                var mengeAuftragAlsHandel = mengeAuftragHandel.ToString($"N{pos.MengeHandelNks}", CultureInfo.CurrentUICulture);
                var mengeAuftragAlsVerpackung = mengeAuftragVerpackung.ToString($"N{pos.VKMengeVerpackungNks}", CultureInfo.CurrentUICulture);
                // Each figure is formatted with "N" plus the line's decimal count in the current
                // UI culture, for example N2 turns 1234.5 into "1,234.50" under an English
                // culture.
                var reservierungSumme = resInfoList.Sum(p => p.Reserve).ToString($"N{pos.MengeLagerNks}", CultureInfo.CurrentUICulture);
                // Open is needed minus the sum of reserves. It becomes negative when more than the
                // needed quantity is reserved.
                var reservierungOffen = (mengeBasisAuftrag - resInfoList.Sum(p => p.Reserve)).ToString($"N{pos.MengeLagerNks}", CultureInfo.CurrentUICulture);
                // Without a predecessor line, the open quantity of the predecessor defaults to the
                // order quantity. The decimal field below gets the same default.
                var reservierungOffenVorPos = mengeAuftrag;

                pos.GARRITIXProperties.DecimalValues["abaReservierungMengeVorPosOffen"] = mengeBasisAuftrag.ToDecimal();
                // Looks up predecessor lines by the saved process line handle. The handle for new
                // lines is used when the line has not yet received one (handle 0 or less).
                var vorgaengerPositionen = TelrirelVorgangData.GetVorgangPositionsByVorPosId(mandant, beleg.Erfassungsart, pos.VorgangspositionsHandle > 0 ? pos.VorgangspositionsHandle : pos.VorgangspositionsHandleNew);
                if (vorgaengerPositionen != null && vorgaengerPositionen.Any())
                {
                    // Only the first predecessor is used. Open equals ordered minus delivered plus
                    // returned, so 10 ordered, 7 delivered and 1 returned give 4.
                    var diff = vorgaengerPositionen.FirstOrDefault().GGBestellt - vorgaengerPositionen.FirstOrDefault().GGGeliefert;
                    var menge = diff + vorgaengerPositionen.FirstOrDefault().GGRetour;
                    reservierungOffenVorPos = menge.GetValueOrDefault().ToString($"N{pos.MengeLagerNks}", CultureInfo.CurrentUICulture);
                    pos.GARRITIXProperties.DecimalValues["abaReservierungMengeVorPosOffen"] = menge.ToDecimal();
                }

                var positionInfo = $"{pos.Artikelnummer} {pos.Matchcode} - {mengeBasisAuftrag} {mCalc.MengeLagerMe} (VK: {mengeAuftragAlsHandel} {pos.HandelMengeneinheit})";
                // For lines entered in the VK quantity type, the caption also shows the packaging
                // quantity and unit after the trade quantity.
                if(pos.Mengenart == ArtikelMengenart.VK) positionInfo = $"{pos.Artikelnummer} {pos.Matchcode} - {mengeBasisAuftrag} {mCalc.MengeLagerMe} (VK: {mengeAuftragAlsHandel} {pos.HandelMengeneinheit} / VP: {mengeAuftragAlsVerpackung} {pos.VKVerpackungsMengeneinheit})";
                var hinweis = $"Menge ausgewählt: {reservierungSumme} / benötigt: {mengeBasisAuftrag} / offen: {reservierungOffen} / offen VorPos: {reservierungOffenVorPos} ";

                pos.GARRITIXProperties.DecimalValues["abaReservierungSumMengeReserviert"] = resInfoList.Sum(p => p.Reserve);
                pos.GARRITIXProperties.StringValues["abaReservierungBelegInfo"] = belegInfo;
                pos.GARRITIXProperties.StringValues["abaReservierungPosInfo"] = positionInfo;
                pos.GARRITIXProperties.StringValues["abaReservierungHinweisMengeReserviert"] = hinweis;
                // The batch obligation flag is stored as an integer so the dialog can read it from
                // IntegerValues.
                pos.GARRITIXProperties.IntegerValues["abaReservierungChargenpflicht"] = Renlarex.Core.Tools.ConversionHelper.ToInt32(pos.ChargenPflicht);

                var strListe = "";
                int anzahl = 0;
                // Only Variante lines have leaf components to list. For every other line the count
                // is written as 0 and the list as empty, replacing any earlier values.
                if (pos.Stuecklistentyp == Stuecklistentyp.Variante)
                {
                    foreach (var stueck in pos.Stueckliste)
                    {
                        // The list string is threaded through each call and returned, while anzahl
                        // is passed by ref and counts every leaf found in depth-first order.
                        strListe = PrepareAbfPositionInfoStueckliste(mandant, beleg, pos, stueck, pos.Artikelnummer, pos.AuspraegungsHandle, strListe, ref anzahl);
                    }
                }
                pos.GARRITIXProperties.IntegerValues["abaReservierungStuecklisteElementeAnzahl"] = anzahl;
                pos.GARRITIXProperties.StringValues["abaReservierungPosStuecklisteAufgeloest"] = strListe;
            }
            catch (Exception ex)
            {
                Integration.Logging.TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Appends one quoted entry per leaf component to elemente and counts it, recursing through
        /// nested Variante nodes. Entries look like "A::0::B::5", joined by ";", where the first
        /// pair is the direct parent's article and variant and the second pair is the leaf's own.
        /// </summary>
        private static string PrepareAbfPositionInfoStueckliste(Mandant mandant, Beleg beleg, BelegPosition pos, BelegStueckliste stueck, string parentArtikelnummer, int parentAuspraegungId, string elemente, ref int anzahlElemente)
        {
            try
            {
                if (stueck.Stuecklistentyp == Stuecklistentyp.Variante)
                {
                    foreach (var st in stueck.Stuecklisten)
                    {
                        // A nested Variante passes its own article and variant as the parent, so
                        // each key names the immediate Variante above the leaf rather than the
                        // order line.
                        elemente = PrepareAbfPositionInfoStueckliste(mandant, beleg, pos, st, stueck.Artikelnummer, stueck.AuspraegungsHandle, elemente, ref anzahlElemente);
                    }
                }
                else
                {
                    // A separator is added only when the string already holds an entry, so the
                    // first entry has no leading ";".
                    if (!string.IsNullOrWhiteSpace(elemente)) elemente += ";";
                    elemente += string.Format("{0}{1}::{2}::{3}::{4}{5}", "\"", parentArtikelnummer, parentAuspraegungId, stueck.Artikelnummer, stueck.AuspraegungsHandle, "\"");
                    anzahlElemente++;
                }

                return elemente;
            }
            catch (Exception ex)
            {
                Integration.Logging.TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Walks the components of a Variante line and fills the line's GARRITIX fields for the one
        /// leaf whose key matches abaReservierungStuecklisteElement. Non-Variante lines are left
        /// unchanged.
        /// </summary>
        public static void PrepareAbfPositionStuecklisteInfo(Mandant mandant, Beleg beleg, BelegPosition pos)
        {
            try
            {
                // The counter is shared by ref across the whole recursion, so it ends up as the
                // 1-based position of the matched leaf in the same depth-first order used to build
                // the component list.
                int counter = 0;
                if (pos.Stuecklistentyp == Stuecklistentyp.Variante)
                {
                    foreach (var stueck in pos.Stueckliste)
                    {
                        PrepareAbfPositionStuecklisteInfo(mandant, beleg, pos, stueck, pos.Artikelnummer, pos.AuspraegungsHandle, ref counter);
                    }
                }
            }
            catch (Exception ex)
            {
                Integration.Logging.TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Recursive worker for the public overload. Every leaf increments the counter, but only a
        /// leaf whose unquoted key equals the selected element writes its data into the parent
        /// line's GARRITIX fields.
        /// </summary>
        private static void PrepareAbfPositionStuecklisteInfo(Mandant mandant, Beleg beleg, BelegPosition pos, BelegStueckliste stueck, string parentArtikelnummer, int parentAuspraegungId, ref int counter)
        {
            try
            {
                if (stueck.Stuecklistentyp == Stuecklistentyp.Variante)
                {
                    foreach (var st in stueck.Stuecklisten)
                    {
                        PrepareAbfPositionStuecklisteInfo(mandant, beleg, pos, st, stueck.Artikelnummer, stueck.AuspraegungsHandle, ref counter);
                    }
                }
                else
                {
                    // The increment happens before the key check, so leaves that do not match
                    // still advance the position. Example: the third matching leaf out of five
                    // shows "Stücklistenelement 3 von 5".
                    counter++;
                    var elementStr = pos.GARRITIXProperties.StringValues["abaReservierungStuecklisteElement"];
                    // The total is the count written earlier by PrepareAbfPositionInfo and is used
                    // only for the "of" part of the hint.
                    var elementeAnzahl = pos.GARRITIXProperties.IntegerValues["abaReservierungStuecklisteElementeAnzahl"];
                    // The selected element key has no quotes, unlike the entries in
                    // abaReservierungPosStuecklisteAufgeloest. If two leaves produce the same key,
                    // each one writes the fields below and the later one's values remain.
                    if (elementStr != string.Format("{0}::{1}::{2}::{3}", parentArtikelnummer, parentAuspraegungId, stueck.Artikelnummer, stueck.AuspraegungsHandle)) return;

                    // Existing reserves for this component are read without the customer analysis
                    // check, only to sum what is already chosen.
                    var resInfoList = ReservierungInfoDataAbf.Get(mandant, stueck, false);
                    var mengeBasisAuftrag = stueck.MengeBasis.ToString($"N{stueck.MengeBasisNks}", CultureInfo.CurrentUICulture);
                    var reservierungSumme = resInfoList.Sum(p => p.Reserve).ToString($"N{stueck.MengeBasisNks}", CultureInfo.CurrentUICulture);
                    var reservierungOffen = (stueck.MengeBasis - resInfoList.Sum(p => p.Reserve)).ToString($"N{stueck.MengeBasisNks}", CultureInfo.CurrentUICulture);
                    var positionInfo = stueck.Artikelnummer + " " + stueck.Bezeichnung1 + " - " + mengeBasisAuftrag + " " + stueck.MengeneinheitBasis;
                    var reservierungOffenVorPos = mengeBasisAuftrag;

                    // The component's own base quantity is the default open predecessor quantity.
                    // Like the other fields below, it is stored on the parent line, not on the
                    // component.
                    pos.GARRITIXProperties.DecimalValues["abaReservierungMengeVorPosOffen"] = stueck.MengeBasis.ToDecimal();
                    // The predecessor is looked up from the order line's process handle, so all
                    // components of one line see the same predecessor quantities.
                    var vorgaengerPositionen = TelrirelVorgangData.GetVorgangPositionsByVorPosId(mandant, beleg.Erfassungsart, pos.VorgangspositionsHandle > 0 ? pos.VorgangspositionsHandle : pos.VorgangspositionsHandleNew);
                    if (vorgaengerPositionen != null && vorgaengerPositionen.Any())
                    {
                        var diff = vorgaengerPositionen.FirstOrDefault().GGBestellt - vorgaengerPositionen.FirstOrDefault().GGGeliefert;
                        var menge = diff + vorgaengerPositionen.FirstOrDefault().GGRetour;
                        reservierungOffenVorPos = menge.GetValueOrDefault().ToString($"N{pos.MengeLagerNks}", CultureInfo.CurrentUICulture);
                        pos.GARRITIXProperties.DecimalValues["abaReservierungMengeVorPosOffen"] = menge.ToDecimal();
                    }

                    var hinweis = "Menge ausgewählt: " + reservierungSumme + " / benötigt: " + mengeBasisAuftrag + " / offen: " + reservierungOffen + " / offen VorPos: " + reservierungOffenVorPos;
                    var stueckInfo = $"Stücklistenelement {counter} von {elementeAnzahl}";

                    pos.GARRITIXProperties.DecimalValues["abaReservierungSumMengeReserviert"] = resInfoList.Sum(p => p.Reserve);
                    pos.GARRITIXProperties.IntegerValues["abaReservierungStuecklisteElementeNummer"] = counter;
                    pos.GARRITIXProperties.DecimalValues["abaReservierungStuecklisteElementMenge"] = stueck.MengeBasis;
                    pos.GARRITIXProperties.StringValues["abaReservierungPosStueckInfo"] = positionInfo;
                    pos.GARRITIXProperties.StringValues["abaReservierungHinweisMengeReserviert"] = hinweis;
                    pos.GARRITIXProperties.StringValues["abaReservierungHinweisStueckliste"] = stueckInfo;
                    pos.GARRITIXProperties.IntegerValues["abaReservierungChargenpflicht"] = Renlarex.Core.Tools.ConversionHelper.ToInt32(stueck.ChargenPflicht);
                }
            }
            catch (Exception ex)
            {
                Integration.Logging.TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Loads the reservable stock for a line into its GARRITIX list. In automatic mode it also
        /// distributes the needed quantity over the stock lots and persists that as temporary
        /// reservations. Variante lines skip the allocation and handle their components instead.
        /// </summary>
        public static void PrepareAbfPositionReservierungenInfo(Mandant mandant, Beleg beleg, BelegPosition pos, Reservierungen.ReservierungErfassung.ReservierungenErfassungsParameter resParameter, ReservierungErfassungModus reservierungErfassungModus)
        {
            try
            {
                // The info lists of the line and, for Variante lines, of its components are
                // cleared before reloading, so stale entries from a previous preparation do not
                // remain.
                ReservierungsFunctions.ResetReservierungenInfoAbf(pos);
                if (pos.Stuecklistentyp == Stuecklistentyp.Variante) ReservierungsFunctions.ResetReservierungenInfoAbf(pos.Stueckliste);
                var erfassungsKey = ReservierungsFunctions.GetBelegPositionErfassungsKey(pos);
                var resInfoList = ReservierungInfoDataAbf.Get(mandant, pos, resParameter.CheckKundenAnalysen);
                // When existing reservations are not to be shown, the line's list is narrowed with
                // FilterReserved before any allocation happens.
                if (!resParameter.ShowReservierungenVorhanden) resInfoList = resInfoList.FilterReserved();

                // Copies the user-defined fields of each lot's batch record into the matching info
                // entry before it is shown or allocated.
                resInfoList.ForEach(p => SetUserPropertiesFromCharge(mandant, p));

                var reservierungWirkung = ReservierungDataAbf.GetWirkung(mandant, Erfassungsart.AbfAuftrag, pos.Parent.Kennzeichen);
                // Undefined means the caller left the choice open. The mode then comes from the
                // AbfAuftrag configuration for the document's Kennzeichen.
                if (reservierungErfassungModus == ReservierungErfassungModus.Undefined) reservierungErfassungModus = ReservierungDataAbf.GetErfassungModus(mandant, Erfassungsart.AbfAuftrag, pos.Parent.Kennzeichen);

                if (reservierungErfassungModus == ReservierungErfassungModus.Automatisch && pos.Stuecklistentyp != Stuecklistentyp.Variante)
                {
                    if (resInfoList != null && resInfoList.Any())
                    {
                        // Clears all earlier reserves first, so automatic allocation always starts
                        // from zero rather than adding to the previous distribution.
                        resInfoList.Where(p => p.Reserve != 0).ForEach(p => p.Reserve = 0);
                        decimal rest = pos.MengeBasis;
                        // Lots with stock but no valid expiry date get a date 999 years ahead, so
                        // the expiry ordering below takes them last.
                        resInfoList.Where(p => p.ReservableBestand > 0 && !p.Verfallsdatum.IsValidDate()).ForEach(p => p.Verfallsdatum = DateTime.Now.Date.AddYears(999));
                        // Allocates first-expiring first. Example: 10 needed, lot A (expiring
                        // sooner, 4 available) gets 4 and lot B (8 available) gets the remaining
                        // 6.
                        foreach (var resInfoPos in resInfoList.Where(p => p.ReservableBestand > 0 && p.Verfallsdatum.IsValidDate()).OrderBy(p => p.Verfallsdatum))
                        {
                            resInfoPos.ErfassungsKey = erfassungsKey;
                            resInfoPos.IstTemporaer = true;
                            resInfoPos.IstDirty = true;

                            // Marking happens before the remaining-quantity check, so the lot
                            // reached once the need is covered also carries the key and flags but
                            // keeps a reserve of 0.
                            if (rest <= 0) break;
                            var menge = rest >= resInfoPos.ReservableBestand ? resInfoPos.ReservableBestand : rest;
                            resInfoPos.Reserve = menge;
                            rest -= menge;
                        }
                        // The allocation is written as temporary reservations under the line's
                        // entry key, and they are later removed together by that key when the
                        // document is discarded.
                        ReservierungInfoDataAbf.Set(mandant, pos, resInfoList);
                        // Non-zero marks the line dirty. ExecuteReservierungenAbfBelegPosition
                        // saves only lines with this flag set.
                        pos.GARRITIXProperties.IntegerValues["abaReservierungDirty"] = -1;
                    }
                }
                else
                {
                    // Manual mode sorts the list by the user's sort setting, but only when the
                    // Wirkung value is not negative. Automatic mode leaves the list order
                    // unchanged and only iterates it by expiry.
                    if (!string.IsNullOrWhiteSpace(resParameter.Sortierung) && reservierungWirkung >= 0) resInfoList = SortReservierungenInfoList(resInfoList, resParameter.Sortierung);
                }

                // The list is stored on the line in both modes, after allocation or sorting.
                ReservierungsFunctions.SetReservierungenInfoAbf(pos, resInfoList);

                if (pos.Stuecklistentyp == Stuecklistentyp.Variante)
                {
                    // Components reuse the order line's entry key, so their temporary reservations
                    // are deleted together with the line's.
                    foreach (var stueck in pos.Stueckliste) PrepareAbfPositionStuecklisteReservierungenInfo(mandant, stueck, erfassungsKey, reservierungWirkung, reservierungErfassungModus, resParameter);
                }
            }
            catch (Exception ex)
            {
                Integration.Logging.TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Same allocation as for the order line, applied to each leaf component of a Variante
        /// line. In automatic mode the first-expiring lots are reserved up to the component's base
        /// quantity.
        /// </summary>
        private static void PrepareAbfPositionStuecklisteReservierungenInfo(Mandant mandant, BelegStueckliste stueck, string erfassungsKey, ReservierungWirkung reservierungWirkung, ReservierungErfassungModus reservierungErfassungModus, Reservierungen.ReservierungErfassung.ReservierungenErfassungsParameter resParameter)
        {
            if (stueck.Stuecklistentyp == Stuecklistentyp.Variante)
            {
                foreach (var st in stueck.Stuecklisten)
                {
                    PrepareAbfPositionStuecklisteReservierungenInfo(mandant, st, erfassungsKey, reservierungWirkung, reservierungErfassungModus, resParameter);
                }
            }
            else
            {
                var resInfoList = ReservierungInfoDataAbf.Get(mandant, stueck, resParameter.CheckKundenAnalysen);
                if (reservierungErfassungModus == ReservierungErfassungModus.Automatisch && stueck.Stuecklistentyp != Stuecklistentyp.Variante)
                {
                    if (resInfoList != null && resInfoList.Any())
                    {
                        // Earlier reserves are zeroed first, so rerunning the automatic mode
                        // replaces the previous distribution.
                        resInfoList.Where(p => p.Reserve != 0).ForEach(p => p.Reserve = 0);

                        decimal rest = stueck.MengeBasis;
                        resInfoList.Where(p => p.ReservableBestand > 0 && !p.Verfallsdatum.IsValidDate()).ForEach(p => p.Verfallsdatum = DateTime.Now.Date.AddYears(999));
                        foreach (var resInfoPos in resInfoList.Where(p => p.ReservableBestand > 0 && p.Verfallsdatum.IsValidDate()).OrderBy(p => p.Verfallsdatum))
                        {
                            // Here the break check comes after the reserve is applied, so the loop
                            // stops right after the lot that covers the need. A starting quantity
                            // of 0 reserves 0 on the first lot and then stops.
                            var reserve = rest >= resInfoPos.ReservableBestand ? resInfoPos.ReservableBestand : rest;
                            resInfoPos.ErfassungsKey = erfassungsKey;
                            resInfoPos.IstTemporaer = true;
                            resInfoPos.IstDirty = true;

                            resInfoPos.Reserve = reserve;
                            rest -= reserve;

                            if (rest <= 0) break;
                        }

                        ReservierungInfoDataAbf.Set(mandant, stueck, resInfoList);
                        // The dirty flag is set on the owning order line, which is where
                        // ExecuteReservierungenAbfBelegPosition looks for it.
                        stueck.Parent.GARRITIXProperties.IntegerValues["abaReservierungDirty"] = -1;
                    }
                }
                else
                {
                    // For components the FilterReserved step applies only outside automatic mode,
                    // so automatic allocation sees the unfiltered lot list.
                    if (!resParameter.ShowReservierungenVorhanden) resInfoList = resInfoList.FilterReserved();
                    if (!string.IsNullOrWhiteSpace(resParameter.Sortierung) && reservierungWirkung >= 0) resInfoList = SortReservierungenInfoList(resInfoList, resParameter.Sortierung);
                }

                ReservierungsFunctions.SetReservierungenInfoAbf(stueck, resInfoList);
            }
        }

        /// <summary>
        /// Stores a fresh, filtered and sorted info list for the selected component in
        /// BelnetorReservierungenInfoStueck. StueckReservierungInfoToPosReservierungInfo later
        /// reads this list back.
        /// </summary>
        public static void PrepareReservierungenInfoStueckliste(Mandant mandant, Beleg beleg, BelegPosition pos, Reservierungen.ReservierungErfassung.ReservierungenErfassungsParameter resParameter)
        {
            try
            {
                var reservierungWirkung = ReservierungDataAbf.GetWirkung(mandant, Erfassungsart.AbfAuftrag, pos.Parent.Kennzeichen);

                foreach (var stueck in pos.Stueckliste)
                {
                    PrepareReservierungenInfoStueckliste(mandant, beleg, pos, stueck, reservierungWirkung, resParameter, pos.Artikelnummer, pos.AuspraegungsHandle);
                }

                return;
            }
            catch (Exception ex)
            {
                Integration.Logging.TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Recursive worker: only the leaf matching the selected element key loads its list, so
        /// other leaves leave BelnetorReservierungenInfoStueck untouched.
        /// </summary>
        private static void PrepareReservierungenInfoStueckliste(Mandant mandant, Beleg beleg, BelegPosition pos, BelegStueckliste stueck, ReservierungWirkung reservierungWirkung, Reservierungen.ReservierungErfassung.ReservierungenErfassungsParameter resParameter, string parentArtikelnummer, int parentAuspraegungId)
        {
            try
            {
                // The list stays empty and unused unless this node is the matching leaf.
                var initialResStueckList = new ReservierungenInfoList();
                if (stueck.Stuecklistentyp == Stuecklistentyp.Variante)
                {
                    foreach (var st in stueck.Stuecklisten)
                    {
                        PrepareReservierungenInfoStueckliste(mandant, beleg, pos, st, reservierungWirkung, resParameter, stueck.Artikelnummer, stueck.AuspraegungsHandle);
                    }
                }
                else
                {
                    var elementStr = pos.GARRITIXProperties.StringValues["abaReservierungStuecklisteElement"];
                    if (elementStr == string.Format("{0}::{1}::{2}::{3}", parentArtikelnummer, parentAuspraegungId, stueck.Artikelnummer, stueck.AuspraegungsHandle))
                    {
                        // The customer analysis setting is passed through here, unlike in the
                        // display-only lookups.
                        initialResStueckList = ReservierungInfoDataAbf.Get(mandant, stueck, resParameter.CheckKundenAnalysen);
                        if (!resParameter.ShowReservierungenVorhanden) initialResStueckList = initialResStueckList.FilterReserved();
                        if (!string.IsNullOrWhiteSpace(resParameter.Sortierung) && reservierungWirkung >= 0) initialResStueckList = SortReservierungenInfoList(initialResStueckList, resParameter.Sortierung);

                        // Stored on the order line, so only one component's working list exists at
                        // a time, namely the one for the currently selected element.
                        pos.GARRITIXProperties.ObjectValues["BelnetorReservierungenInfoStueck"] = initialResStueckList;
                    }
                }
                return;
            }
            catch (Exception ex)
            {
                Integration.Logging.TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Copies the reserve choices held in BelnetorReservierungenInfoStueck back into the
        /// matching component's own info list. Non-Variante lines are left unchanged.
        /// </summary>
        public static void StueckReservierungInfoToPosReservierungInfo(Mandant mandant, Beleg beleg, BelegPosition pos)
        {
            try
            {
                if (pos.Stuecklistentyp == Stuecklistentyp.Variante)
                {
                    foreach (var stueck in pos.Stueckliste)
                    {
                        StueckReservierungInfoToPosReservierungInfo(mandant, beleg, pos, stueck, pos.Artikelnummer, pos.AuspraegungsHandle);
                    }
                }
            }
            catch (Exception ex)
            {
                Integration.Logging.TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Recursive worker. Only the leaf whose key equals the selected element is updated.
        /// </summary>
        public static void StueckReservierungInfoToPosReservierungInfo(Mandant mandant, Beleg beleg, BelegPosition pos, BelegStueckliste stueck, string parentArtikelnummer, int parentAuspraegungId)
        {
            try
            {
                if (stueck.Stuecklistentyp == Stuecklistentyp.Variante)
                {
                    foreach (var st in stueck.Stuecklisten)
                    {
                        StueckReservierungInfoToPosReservierungInfo(mandant, beleg, pos, st, stueck.Artikelnummer, stueck.AuspraegungsHandle);
                    }
                }
                else
                {
                    var elementStr = pos.GARRITIXProperties.StringValues["abaReservierungStuecklisteElement"];
                    if (elementStr == string.Format("{0}::{1}::{2}::{3}", parentArtikelnummer, parentAuspraegungId, stueck.Artikelnummer, stueck.AuspraegungsHandle))
                    {
                        var initialResStueckList = new ReservierungenInfoList();
                        // Expects PrepareReservierungenInfoStueckliste or the Verursacher update
                        // to have stored this list for the same element beforehand.
                        initialResStueckList = (ReservierungenInfoList)pos.GARRITIXProperties.ObjectValues["BelnetorReservierungenInfoStueck"];
                        var resStueckList = ReservierungsFunctions.GetReservierungenInfoAbf(stueck);
                        // Entries are matched first by article and variant, then by batch and
                        // expiry date. Each matching entry in the component's list takes over the
                        // reserve, temporary flag, entry key, storage bin and expiry time.
                        foreach (var tmpResInfoPos in initialResStueckList.Where(p => p.Artikelnummer == stueck.Artikelnummer && p.AuspraegungId == stueck.AuspraegungsHandle))
                        {
                            foreach (var resInfoPos in resStueckList.Where(p => p.Charge == tmpResInfoPos.Charge && p.Verfallsdatum == tmpResInfoPos.Verfallsdatum))
                            {
                                resInfoPos.Reserve = tmpResInfoPos.Reserve;
                                resInfoPos.IstTemporaer = tmpResInfoPos.IstTemporaer;
                                resInfoPos.ErfassungsKey = tmpResInfoPos.ErfassungsKey;
                                resInfoPos.PlatzID = tmpResInfoPos.PlatzID;
                                resInfoPos.Expires = tmpResInfoPos.Expires;
                            }
                        }
                        // Writes the updated component list back so a later save picks up the
                        // copied reserves.
                        ReservierungsFunctions.SetReservierungenInfoAbf(stueck, resStueckList);
                    }
                }
            }
            catch (Exception ex)
            {
                Integration.Logging.TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Undoes reservation changes when the document is discarded. A new, unsaved document loses
        /// all its reservations, a changed one has each line reverted, and in every case temporary
        /// reservations under the document's entry key are deleted.
        /// </summary>
        public static void AfterBelegVerwerfen(Mandant mandant, Beleg beleg)
        {
            try
            {
                // Only material, working-time and service lines carry reservations here. Any other
                // line type is skipped.
                foreach (var pos in beleg.Positionen.Where(p => p.Positionstyp == Positionstyp.Material || p.Positionstyp == Positionstyp.Arbeitszeit || p.Positionstyp == Positionstyp.Serviceposition))
                {
                    if (beleg.Speicherstatus == BelegSpeicherstatus.NeuNichtGespeichert)
                    {
                        // For a never-saved document the document-wide reservation list is fetched
                        // and deleted on each pass over a qualifying line.
                        var resList = ReservierungDataAbf.GetReservierungenList(mandant, beleg);
                        ReservierungData.Delete(mandant, resList);
                    }
                    else if (beleg.Speicherstatus == BelegSpeicherstatus.GeaendertNichtGespeichert)
                    {
                        AfterBelegPositionVerwerfen(mandant, pos);
                    }
                }
                var erfKey = ReservierungsFunctions.GetBelegErfassungsKey(beleg);
                // Runs regardless of the save state and also when no line qualified, so temporary
                // reservations never outlive a discard.
                ReservierungData.DeleteTemporaereReservierungen(mandant, erfKey);
            }
            catch (Exception ex)
            {
                Integration.Logging.TraceLog.LogException(ex);
                throw ex;
            }
        }

        /// <summary>
        /// Reverts one line. A line with handle 0 was never saved, so its reservations are deleted.
        /// A saved line gets back the list captured at load and that list is saved again.
        /// </summary>
        private static void AfterBelegPositionVerwerfen(Mandant mandant, BelegPosition pos)
        {
            try
            {
                if (pos.Handle == 0)
                {
                    var resList = ReservierungDataAbf.GetAbf(mandant, pos);
                    ReservierungData.Delete(mandant, resList);
                }
                else
                {
                    // The true slot holds the list as BelegProxyLoadPosition stored it at load. It
                    // is copied into the working slot, which is then read back and saved.
                    var resList = ReservierungsFunctions.GetReservierungenAbf(pos, true);
                    ReservierungsFunctions.SetReservierungenAbf(pos, resList, false);
                    var resListToSave = ReservierungsFunctions.GetReservierungenAbf(pos, false);
                    ReservierungData.Save(mandant, resListToSave, false);
                }

                // Components of a Variante line are reverted too, with the same rule applied per
                // component handle.
                if (pos.Stuecklistentyp == Stuecklistentyp.Variante) AfterBelegPositionStuecklisteVerwerfen(mandant, pos.Stueckliste);
            }
            catch (Exception ex)
            {
                Integration.Logging.TraceLog.LogException(ex);
                throw ex;
            }
        }

        /// <summary>
        /// Applies the unsaved-delete or restore-from-load rule to every component. Nested Variante
        /// nodes are handled after their children, and the node itself is processed as well.
        /// </summary>
        private static void AfterBelegPositionStuecklisteVerwerfen(Mandant mandant, BelegStuecklisteCollection stueckliste)
        {
            try
            {
                foreach (var stueck in stueckliste)
                {
                    if (stueck.Stuecklistentyp == Stuecklistentyp.Variante)
                    {
                        AfterBelegPositionStuecklisteVerwerfen(mandant, stueck.Stuecklisten);
                    }

                    if (stueck.Handle == 0)
                    {
                        var resList = ReservierungDataAbf.GetAbf(mandant, stueck);
                        ReservierungData.Delete(mandant, resList);
                    }
                    else
                    {
                        var resList = ReservierungsFunctions.GetReservierungenAbf(stueck, true);
                        ReservierungsFunctions.SetReservierungenAbf(stueck, resList, false);
                        var resListToSave = ReservierungsFunctions.GetReservierungenAbf(stueck, false);
                        ReservierungData.Save(mandant, resListToSave, false);
                    }
                }
            }
            catch (Exception ex)
            {
                Integration.Logging.TraceLog.LogException(ex);
                throw ex;
            }
        }

        public static void ExecuteReservierungenAbfBelegPosition(Mandant mandant, Beleg beleg, BelegPosition pos)
        {
            try
            {
                // Any non-zero flag, such as the -1 written by automatic allocation, counts as
                // dirty. Lines without the flag are not saved at all.
                var isDirty = Renlarex.Core.Tools.ConversionHelper.ToInt16(pos.GARRITIXProperties.IntegerValues["abaReservierungDirty"]) != 0;
                if (!isDirty) return;

                var resInfoList = ReservierungsFunctions.GetReservierungenInfoAbf(pos);
                // The order matters: the info list is written first so that the reservation list
                // read next reflects it, and only then is that list saved and put back into the
                // working slot.
                ReservierungInfoDataAbf.Set(mandant, pos, resInfoList);
                var resList = ReservierungsFunctions.GetReservierungenAbf(pos, false);
                ReservierungData.Save(mandant, resList, false);
                ReservierungsFunctions.SetReservierungenAbf(pos, resList, false);

                // The info list is reread from the database after saving so the dialog shows
                // stored values. A null result becomes an empty list.
                var resInfoListRefreshed = ReservierungInfoDataAbf.Get(mandant, pos, false) ?? new ReservierungenInfoList();
                ReservierungsFunctions.SetReservierungenInfoAbf(pos, resInfoListRefreshed);

                // Components are saved even if only the order line was flagged, since the flag
                // lives only on the line.
                if (pos.Stuecklistentyp == Stuecklistentyp.Variante)
                {
                    foreach (var stueck in pos.Stueckliste)
                    {
                        ExecuteReservierungenAbfBelegPositionStueckliste(mandant, beleg, pos, stueck);
                    }
                }
            }
            catch (Exception ex)
            {
                Integration.Logging.TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Saves each leaf component the same way as the order line: info list, then reservation
        /// list, then a fresh reread.
        /// </summary>
        private static void ExecuteReservierungenAbfBelegPositionStueckliste(Mandant mandant, Beleg beleg, BelegPosition pos, BelegStueckliste stueck)
        {
            try
            {
                if (stueck.Stuecklistentyp == Stuecklistentyp.Variante)
                {
                    foreach (var st in stueck.Stuecklisten)
                    {
                        ExecuteReservierungenAbfBelegPositionStueckliste(mandant, beleg, pos, st);
                    }
                }
                else
                {
                    var resInfoListStueck = ReservierungsFunctions.GetReservierungenInfoAbf(stueck);
                    ReservierungInfoDataAbf.Set(mandant, stueck, resInfoListStueck);
                    var resListStueck = ReservierungsFunctions.GetReservierungenAbf(stueck, false);
                    ReservierungData.Save(mandant, resListStueck, false);
                    ReservierungsFunctions.SetReservierungenAbf(stueck, resListStueck, false);

                    var resInfoListRefreshed = ReservierungInfoDataAbf.Get(mandant, stueck, false) ?? new ReservierungenInfoList();
                    ReservierungsFunctions.SetReservierungenInfoAbf(stueck, resInfoListRefreshed);
                }
            }
            catch (Exception ex)
            {
                Integration.Logging.TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Splits a sort setting into field and direction. "Menge DESC" sorts by Menge descending,
        /// "Menge" sorts ascending, and any value ending in DESC, in any case, is treated as
        /// descending.
        /// </summary>
        internal static ReservierungenInfoList SortReservierungenInfoList(ReservierungenInfoList resInfoList, string sortierung)
        {
            if (!string.IsNullOrWhiteSpace(sortierung))
            {
                string sortBy = sortierung.Trim();
                if (!string.IsNullOrWhiteSpace(sortBy))
                {
                    bool desc = sortBy.ToUpper().EndsWith("DESC");
                    if (desc)
                    {
                        var descIndex = sortBy.LastIndexOf("DESC", StringComparison.InvariantCultureIgnoreCase);
                        // After the suffix is removed, a setting of only "DESC" leaves nothing to
                        // sort by, so the list is returned unsorted.
                        if (descIndex > -1) sortBy = sortBy.Substring(0, descIndex).TrimEnd();
                    }

                    if (!string.IsNullOrWhiteSpace(sortBy))
                    {
                        return resInfoList.Sort(sortBy, desc);
                    }
                }
            }
            return resInfoList;
        }

        /// <summary>
        /// Builds the same hint text as PrepareAbfPositionInfo from raw figures. The given quantity
        /// is converted from its quantity type to base and then to UZ, and all four numbers use the
        /// article's stock decimal count.
        /// </summary>
        public static string GetHinweis(Mandant mandant, string artikelnummer, decimal menge, decimal mengeReserved, belnetor.Shared.FromSage.ArtikelMengenart mengenart, decimal mengeOffenVorPos)
        {
            var artItem = ArtikelData.Get(mandant.MainDevice.RealConnection(), mandant.MainDevice.RealTransaction(), mandant.Id, artikelnummer, true);
            var mCalc = new MengenCalculator(artItem);
            var mengeBasisAuftrag = mCalc.GetMengeBasis(menge, mengenart, false);
            var mengeAuftrag = mCalc.GetMenge(mengeBasisAuftrag, belnetor.Shared.FromSage.ArtikelMengenart.UZ, false);
            // Open is needed minus reserved in UZ units, so 12 needed and 5 reserved show 7.
            var mengeOffen = mengeAuftrag - mengeReserved;
            var mengeAuftragAlsHandel = mengeAuftrag.ToString($"N{mCalc.MengeLagerNks}", CultureInfo.CurrentUICulture);
            var reservierungSumme = mengeReserved.ToString($"N{mCalc.MengeLagerNks}", CultureInfo.CurrentUICulture);
            var reservierungOffen = mengeOffen.ToString($"N{mCalc.MengeLagerNks}", CultureInfo.CurrentUICulture);
            var reservierungOffenVorPos = mengeOffenVorPos.ToString($"N{mCalc.MengeLagerNks}", CultureInfo.CurrentUICulture);
            return "Menge ausgewählt: " + reservierungSumme + " / benötigt: " + mengeAuftragAlsHandel + " / offen: " + reservierungOffen + " / offen VorPos: " + reservierungOffenVorPos;
        }

        /// <summary>
        /// Copies the user-defined field values of the lot's batch record onto the info entry.
        /// Entries without a batch are left as they are.
        /// </summary>
        private static void SetUserPropertiesFromCharge(Mandant man, ReservierungInfo resInfo)
        {
            try
            {
                if (!string.IsNullOrEmpty(resInfo.Charge))
                {
                    bool columnAuspraegungIdExist = DataSchemaHelper.AuspraegungIdExists(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction());
                    QueryParameterList qpl = new QueryParameterList();
                    qpl.AddClauseParameter("Mandant", man.Id);
                    qpl.AddClauseParameter("Artikel", resInfo.Artikelnummer);
                    qpl.AddClauseParameter("Charge", resInfo.Charge);
                    // Batches are looked up by company, article and batch number, and the variant
                    // is then matched on the AuspraegungID column.
                    ChargenSet charges = man.MainDevice.Entities.Chargen.GetList(qpl);
                    ChargenItem charge = charges?.FirstOrDefault(p => p.Container["AuspraegungID"].ToInt32() == resInfo.AuspraegungId);
                    if (charge != null && charge.UserDefinedFields.Any())
                    {
                        charge.UserDefinedFields.ForEach(p =>
                        {
                            // Field names are compared case-insensitively. Batch fields without a
                            // counterpart on the info entry are ignored.
                            var udf = resInfo.UserDefinedFields.ToSageUserDefinedFields().FirstOrDefault(u => u.Name.ToLower() == p.Name.ToLower());
                            if (udf != null) belnetor.Sage100.Reservierungen.Helper.ReservierungsFunctions.FillUserFieldValue(udf, p.Value);
                        });
                    }
                }
            }
            catch (Exception ex)
            {
                Integration.Logging.TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Recomputes the Verursacher of each info entry, either for the line itself or, for a
        /// Variante line, only for the selected component.
        /// </summary>
        public static void ReservierungenInfoVerursacherAktualisieren(Mandant man, BelegPosition position)
        {
            try
            {
                if (position.Stuecklistentyp == Stuecklistentyp.Variante)
                {
                    foreach (var stueck in position.Stueckliste)
                    {
                        ReservierungenInfoVerursacherAktualisierenStueckliste(man, position, stueck, position.Artikelnummer, position.AuspraegungsHandle);
                    }
                }
                else
                {
                    var resList = ReservierungsFunctions.GetReservierungenInfoAbf(position);

                    foreach (var resInfo in resList)
                    {
                        var istCP = true;
                        // An entry without a batch is passed as not batch-managed, so the lookup
                        // works without a batch.
                        if (string.IsNullOrWhiteSpace(resInfo.Charge)) istCP = false;

                        var artItem = ArtikelData.Get(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), man.Id, position.Artikelnummer, true);
                        resInfo.Verursacher = ReservierungInfoData.GetReservierungInfoVerursacher(man, artItem, position.AuspraegungsHandle, resInfo.Charge, istCP);
                    };

                    // Writes the updated entries back into the line's info list.
                    ReservierungsFunctions.SetReservierungenInfoAbf(position, resList);

                    resList = ReservierungsFunctions.GetReservierungenInfoAbf(position);
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        /// <summary>
        /// Recursive worker. Only the leaf whose key matches the selected element is updated, and
        /// every other leaf returns at the key check.
        /// </summary>
        private static void ReservierungenInfoVerursacherAktualisierenStueckliste(Mandant man, BelegPosition position, BelegStueckliste stueck, string parentAritkelnummer, int parentAuspraegungId)
        {
            try
            {
                if (stueck.Stuecklistentyp == Stuecklistentyp.Variante)
                {
                    foreach (var st in stueck.Stuecklisten)
                    {
                        ReservierungenInfoVerursacherAktualisierenStueckliste(man, position, st, stueck.Artikelnummer, stueck.AuspraegungsHandle);
                    }
                }
                else
                {
                    var elementStr = position.GARRITIXProperties.StringValues["abaReservierungStuecklisteElement"];
                    if (elementStr != string.Format("{0}::{1}::{2}::{3}", parentAritkelnummer, parentAuspraegungId, stueck.Artikelnummer, stueck.AuspraegungsHandle)) return;

                    var resList = ReservierungsFunctions.GetReservierungenInfoAbf(stueck);

                    foreach (var resInfo in resList)
                    {
                        var istCP = true;
                        if (string.IsNullOrWhiteSpace(resInfo.Charge)) istCP = false;

                        var artItem = ArtikelData.Get(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), man.Id, stueck.Artikelnummer, true);
                        resInfo.Verursacher = ReservierungInfoData.GetReservierungInfoVerursacher(man, artItem, stueck.AuspraegungsHandle, resInfo.Charge, istCP);
                    };

                    // The updated list also replaces BelnetorReservierungenInfoStueck, so a later
                    // StueckReservierungInfoToPosReservierungInfo works on the list with the new
                    // Verursacher values.
                    position.GARRITIXProperties.ObjectValues["BelnetorReservierungenInfoStueck"] = resList;
                    ReservierungsFunctions.SetReservierungenInfoAbf(stueck, resList);
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        /// <summary>
        /// Loads all reservations of the document in one query and hands each line its share. A
        /// null result becomes an empty list, so every line still gets empty lists set.
        /// </summary>
        public static void BelegProxyLoad(Mandant man, Beleg beleg)
        {
            try
            {
                var resList = ReservierungDataAbf.Load(man, beleg) ?? new ReservierungenList();

                foreach (var pos in beleg.Positionen)
                {
                    BelegProxyLoadPosition(man, pos, resList);
                }
            }
            catch (Exception ex)
            {
                Integration.Logging.TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Non-Variante lines take reservations whose BelPosId equals their handle. Variante lines
        /// pass the whole list down to their components.
        /// </summary>
        private static void BelegProxyLoadPosition(Mandant man, BelegPosition pos, ReservierungenList resList)
        {
            if (pos.Stuecklistentyp == Stuecklistentyp.Variante)
            {
                foreach (var stueck in pos.Stueckliste)
                {
                    BelegProxyLoadStueckliste(man, stueck, resList);
                }
            }
            else
            {
                var resListPos = new ReservierungenList();
                foreach (var resPos in resList)
                {
                    if (resPos.BelPosId == pos.Handle) resListPos.Add(resPos);
                }
                ReservierungsFunctions.SetReservierungenAbf(pos, resListPos, false);
                // The same list goes into both the working slot and the loaded slot. The discard
                // methods later read the loaded slot to undo edits.
                ReservierungsFunctions.SetReservierungenAbf(pos, resListPos, true);
                var resInfoList = ReservierungInfoDataAbf.Get(man, pos, false) ?? new ReservierungenInfoList();
                resInfoList.ForEach(p =>
                {
                    // Only entries with a storage bin get a short name. A bin id that is not found
                    // gives an empty name, and entries with id 0 keep their current name.
                    if (p.PlatzID != 0)
                    {
                        var lp = man.MainDevice.Entities.Lagerplaetze.GetItem(p.PlatzID, man.Id);
                        if (lp != null) p.Kurzbezeichnung = lp.KurzbezeichnungValue;
                        else p.Kurzbezeichnung = string.Empty;
                    }
                });
                ReservierungsFunctions.SetReservierungenInfoAbf(pos, resInfoList);
            }
        }

        /// <summary>
        /// Leaf components take reservations whose BelPosStId equals their handle. Nested Variante
        /// nodes pass the whole list down.
        /// </summary>
        private static void BelegProxyLoadStueckliste(Mandant man, BelegStueckliste stueck, ReservierungenList resList)
        {
            if (stueck.Stuecklistentyp == Stuecklistentyp.Variante)
            {
                foreach (var st in stueck.Stuecklisten)
                {
                    BelegProxyLoadStueckliste(man, st, resList);
                }
            }
            else
            {
                var resListSt = new ReservierungenList();
                foreach (var resSt in resList)
                {
                    if (resSt.BelPosStId == stueck.Handle) resListSt.Add(resSt);
                }
                ReservierungsFunctions.SetReservierungenAbf(stueck, resListSt, false);
                // As for lines, the loaded copy is kept for restoring on discard.
                ReservierungsFunctions.SetReservierungenAbf(stueck, resListSt, true);
                var resInfoList = ReservierungInfoDataAbf.Get(man, stueck, false) ?? new ReservierungenInfoList();
                resInfoList.ForEach(p =>
                {
                    // Bin names are resolved the same way as for lines, with an empty name when
                    // the bin is not found.
                    if (p.PlatzID != 0)
                    {
                        var lp = man.MainDevice.Entities.Lagerplaetze.GetItem(p.PlatzID, man.Id);
                        if (lp != null) p.Kurzbezeichnung = lp.KurzbezeichnungValue;
                        else p.Kurzbezeichnung = string.Empty;
                    }
                });
                ReservierungsFunctions.SetReservierungenInfoAbf(stueck, resInfoList);
            }
        }
    }
}
