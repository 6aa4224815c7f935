/*
 * Decides whether a storage-place booking may go ahead given existing reservations, and adds error
 * 25020 to the booking when it would use reserved stock. The entry overload allows the booking
 * unless the movement type has the user property USER_MitPruefungReservierung set true and is
 * neither an inventory, receipt nor transfer booking. Otherwise it loads the article and runs the
 * batch check when Chargenpflicht equals 3, else the whole-variant check. Both checks read the
 * same Mandant properties for locked storage and stock source, then compare booked quantities with
 * reservable stock.
 */
using static belnetor.Sage100.Integration.Reservierung.Const.Enums;
using belnetor.Sage100.Integration.Reservierung.Items;
using belnetor.Shared.Data;
using belnetor.Shared.FromSage;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Wawi.LagerEngine;
using System;
using System.Collections.Generic;
using System.Linq;
using belnetor.Sage100.Integration.Lager;
using belnetor.Sage100.Integration.Data;

namespace belnetor.Sage100.Integration.Reservierung.Data;

public static class ReservierungInfoDataLager
{
    public static bool AllowLagerbuchung(Mandant man, LagerplatzBuchung lagerbuchung, int? herkunftslagerplatzId)
    {
        // A movement type without this user property is not set up for the check, so the booking
        // passes; the next check also lets it pass when the property is present but false.
        if (!lagerbuchung.Lagerbewegungsart.UserProperties(man).Contains("USER_MitPruefungReservierung"))
            return true;
        if (!lagerbuchung.Lagerbewegungsart.UserProperties(man)["USER_MitPruefungReservierung"].Value.ToBoolean())
            return true;

        // Inventur-/Zugangs-/Umbuchung? Dann keine Prüfung
        if (lagerbuchung.Lagerbewegungsart.IstInventurbuchung)
            return true;
        if (lagerbuchung.Lagerbewegungsart.IstZugang)
            return true;
        if (lagerbuchung.Lagerbewegungsart.IstUmbuchung)
            return true;

        var artItem = ArtikelData.Get(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), man.Id, lagerbuchung.Artikelnummer, true);
        return artItem.Chargenpflicht == 3
            ? AllowLagerbuchungChargen(man, lagerbuchung, herkunftslagerplatzId, artItem, lagerbuchung.AuspraegungsHandle)
            : AllowLagerbuchung(man, lagerbuchung, herkunftslagerplatzId, artItem, lagerbuchung.AuspraegungsHandle);
    }

    /// <summary>
    /// Checks each batch of the booking on its own, fetching stock only for the booked batch
    /// numbers; a booking without a batch collection is allowed.
    /// </summary>
    public static bool AllowLagerbuchungChargen(Mandant man, LagerplatzBuchung lagerbuchung, int? herkunftslagerplatzId, ArtikelItem artItem, int auspraegungId)
    {
        if (lagerbuchung.ChargenCollection == null) return true;

        string[] charge = lagerbuchung.ChargenCollection.Select(c => c.Charge).ToArray();

        // onlyOnLager is true when locked storage is not counted for sales: stock queries then
        // leave it out, and a booking out of a locked place skips the check. A null source place
        // is passed as 0.
        var onlyOnLager = !man.PropertyManager.GetValue(Const.ReservierungKonstanten.MandantenEigenschaften.BeruecksichtigungGesperrteLagerVk).ToBoolean();
        if (onlyOnLager && LagerData.IstSperrlager(man, herkunftslagerplatzId.GetValueOrDefault())) return true;

        // The stored property is read as a short and cast to the enum; any value other than
        // Lagerbestand selects shipping-unit stock.
        ReservierungDatenherkunftBestand datenherkunftBestand = (ReservierungDatenherkunftBestand)man.PropertyManager.GetValue(Const.ReservierungKonstanten.MandantenEigenschaften.DatenherkunftBestand).ToInt16();

        var bestand = datenherkunftBestand == ReservierungDatenherkunftBestand.Lagerbestand
            ? LagerbestandData.GetChargeBestand(man, artItem, auspraegungId, charge, null, null, onlyOnLager)
            : LagerbestandData.GetVersandeinheitenChargeBestand(man, artItem, auspraegungId, charge, null, null, onlyOnLager);

        var reservationInfos = ReservierungInfoData.GetReservierungInfo(man, artItem, auspraegungId, bestand, charge);

        foreach (var ch in lagerbuchung.ChargenCollection)
        {
            if (lagerbuchung.Lagerbewegungsart.Bewegungsart != "EF")
            {
                // Batch numbers are compared without regard to case; a batch with no reservation
                // info does not block the booking.
                var reservationInfo = reservationInfos.Find(r => r.Charge.ToLower() == ch.Charge.ToLower());
                if (reservationInfo == null)
                {
                    continue;
                }
                if (ch.Menge > reservationInfo.ReservableBestand)
                    lagerbuchung.Errors.AppendError(25020, $"Artikel {artItem.Artikelnummer}: Charge '{ch.Charge}' ist reserviert! Benötigt: {ch.Menge}, Reserviert: {reservationInfo.Reserved}, Verwendbar: {reservationInfo.ReservableBestand}");
            }
            else
            {
                var reservationInfo = reservationInfos.Find(r => r.Charge.ToLower() == ch.Charge.ToLower());

                if (reservationInfo == null)
                {
                    continue;
                }
                // For movement type EF, the reservations held by the document in the booking's
                // Referenz, if they are not deleted, are summed and added to the reservable stock.
                string by = $"Mandant = {man.Id} AND Charge = {SqlStrings.ToSqlString(ch.Charge)} AND Artikelnummer = {SqlStrings.ToSqlString(artItem.Artikelnummer)} AND AuspraegungID = {auspraegungId} AND BelId = {lagerbuchung.Referenz} AND IstGeloescht = 0";
                // Each row adds MengeBasis times its ReservierungWirkung, except rows with
                // ReservierungWirkung 2, which add 0. For example, rows of 5 with Wirkung 1 and 3
                // with Wirkung 2 give 5.
                decimal calculatedWirkung = man.MainDevice.GenericConnection.Lookup.GetDecimal("SUM(MengeBasis * iif(ReservierungWirkung = 2, 0, ReservierungWirkung)) AS MengeBasis", "abaReservierungen WITH(READUNCOMMITTED)", by);

                // Example: 10 booked, 4 reservable and 7 held by the document give 11 usable, so
                // no error is added.
                if (ch.Menge > reservationInfo.ReservableBestand + calculatedWirkung)
                    lagerbuchung.Errors.AppendError(25020, $"Artikel {artItem.Artikelnummer}: Charge '{ch.Charge}' ist reserviert! Benötigt: {ch.Menge}, Reserviert: {reservationInfo.Reserved}, Verwendbar: {reservationInfo.ReservableBestand + calculatedWirkung}");

            }
        }

        // Any error already on the booking, including one added before this check, makes the
        // result false.
        return lagerbuchung.Errors.NumberOfErrors == 0;
    }

    public static bool AllowLagerbuchung(Mandant man, LagerplatzBuchung lagerbuchung, int? herkunftslagerplatzId, ArtikelItem artItem, int auspraegungId)
    {
        //                 Lagerplatzbuchung.Menge < reserviert - bestand
        // oder Lager ist ein Sperrlager
        var onlyOnLager = !man.PropertyManager.GetValue(Const.ReservierungKonstanten.MandantenEigenschaften.BeruecksichtigungGesperrteLagerVk).ToBoolean();
        if (onlyOnLager && LagerData.IstSperrlager(man, herkunftslagerplatzId.GetValueOrDefault())) return true;

        ReservierungDatenherkunftBestand datenherkunftBestand = (ReservierungDatenherkunftBestand)man.PropertyManager.GetValue(Const.ReservierungKonstanten.MandantenEigenschaften.DatenherkunftBestand).ToInt16();

        var bestand = datenherkunftBestand == ReservierungDatenherkunftBestand.Lagerbestand
            ? LagerbestandData.GetLagerBestand(man, artItem, auspraegungId, null, null, onlyOnLager)
            : LagerbestandData.GetVersandeinheitenBestand(man, artItem, auspraegungId, null, null, onlyOnLager);

        var reservationInfos = ReservierungInfoData.GetReservierungInfo(man, artItem, auspraegungId, null, bestand);

        // Verfügbar der Auspägung insgesamt
        var sumReservable = reservationInfos.Sum(r => r.ReservableBestand);
        // When there is no reservation info the booking is allowed, as in the batch check.
        if (!reservationInfos.Any()) return true;

        // Example: infos with 3 and 4 reservable sum to 7, so a MengeLager of 8 adds error 25020
        // while 7 passes.
        if (lagerbuchung.MengeLager > sumReservable)
            lagerbuchung.Errors.AppendError(25020, "Bestand ist reserviert!");

        return lagerbuchung.Errors.NumberOfErrors == 0;
    }
}
