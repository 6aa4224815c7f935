/*
 * Builds and saves the reservation rows of a production order position. Get loads the article and
 * takes stock from the source chosen by a Mandant property, limited to production storage
 * locations. It adds batches expected from purchase and production for the order's planned start,
 * turns all of it into reservation info including shipping units, and merges this with
 * reservations already stored for the position. The merge also draws on every position of the same
 * document with the same article and variant. Set writes the chosen Reserve quantities back as
 * reservations of the position.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using static belnetor.Sage100.Integration.Reservierung.Const.Enums;
using belnetor.Sage100.Integration.Reservierung.Helper;
using belnetor.Sage100.Integration.Reservierung.Items;
using belnetor.Shared;
using belnetor.Shared.Data;
using belnetor.Shared.FromSage;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Pps.Fertigungsauftrag;
using Renlarex.OfficeLine.Wawi.Tools;
using belnetor.Sage100.Integration.Lager;
using belnetor.Sage100.Integration.Data;
using Renlarex.Core.Tools;

namespace belnetor.Sage100.Integration.Reservierung.Data;
using Reservierung = belnetor.Sage100.Integration.Reservierung.Items.Reservierung;

public static class ReservierungInfoDataPps
{
    public static ReservierungenInfoList Get(Mandant man, Beleg beleg, BelegPosition belPos)
    {
        // Artikel
        var artItem = ArtikelData.Get(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), man.Id, belPos.RessourceNummer, true);

        // Kopfauspr.
        int auspr = belPos.AuspraegungsHandle;

        // Lagerbestand
        var onlyOnLager = !man.PropertyManager.GetValue(Const.ReservierungKonstanten.MandantenEigenschaften.BeruecksichtigungGesperrteLagerPps).ToBoolean();
        var lagerOrte = ReservierungData.GetLagerOrte(man, DispositionsTyp.produktion, onlyOnLager);
        ReservierungDatenherkunftBestand datenherkunftBestand = (ReservierungDatenherkunftBestand)man.PropertyManager.GetValue(Const.ReservierungKonstanten.MandantenEigenschaften.DatenherkunftBestand).ToInt16();

        var bestand = datenherkunftBestand == ReservierungDatenherkunftBestand.Lagerbestand
            ? LagerbestandData.GetLagerBestand(man, artItem, auspr, null, lagerOrte, onlyOnLager)
            : LagerbestandData.GetVersandeinheitenBestand(man, artItem, auspr, null, lagerOrte, onlyOnLager);

        // Zukünftiger Chargen EK/PPS
        bestand.AddRange(ZukunftigerLagerBestandData.GetExpectedChargenEk(man, artItem, auspr, beleg.SollStarttermin));
        // Both expected-stock lists are taken for the order's SollStarttermin and appended to
        // current stock, so their batches join the charge list below.
        bestand.AddRange(ZukunftigerLagerBestandData.GetExpectedChargenPps(man, artItem, auspr, beleg.SollStarttermin));

        var charges = bestand
            .SelectMany(x => x.Chargen)
            .Select(c => c.Charge)
            .Distinct()
            .ToList();

        // Reservierungen
        var reserved = ReservierungDataPpsFa.Get(man, belPos);
        var reservedLoaded = ReservierungDataPpsFa.GetLoaded(man, belPos);
        // When the loaded reservations name another article than the position's current resource,
        // all reservations of the position are cleared and both lists reloaded. Only the first
        // loaded entry is compared.
        if (reservedLoaded.Count > 0 && reservedLoaded[0].Artikelnummer != belPos.RessourceNummer)
        {
            ReservierungDataPpsFa.ClearReservierungen(man, beleg, belPos);
            reserved = ReservierungDataPpsFa.Get(man, belPos);
            reservedLoaded = ReservierungDataPpsFa.GetLoaded(man, belPos);
        }

        // Batches of existing reservations are added so they get an info row even without stock
        // found; duplicates are dropped when the array is built.
        charges.AddRange(reserved.Select(x => x.Charge).ToList());

        short[] onlyOn = null;
        // The codes 70 and 80 are passed only when storage locations were found; otherwise null is
        // passed.
        if (lagerOrte != null && lagerOrte.Any())
            onlyOn = new short[] { 70, 80 };

        // Reservierbar
        var reservationInfos = ReservierungInfoData.GetReservierungInfo(man, artItem, auspr, bestand, charges.Distinct().ToArray(), onlyOn);
        // Shipping-unit rows are derived from the batch rows just built and appended to the same
        // list, so the merge handles both.
        reservationInfos.AddRange(ReservierungInfoData.GetReservierungInfoVEs(man, artItem, auspr, reservationInfos, charges.Distinct().ToArray(), onlyOn, beleg.BelegHandle, belPos.BelegPositionsHandle));

        // Merge mit vorhandenen Reservierungen
        ReservierungWirkung wirkung = ReservierungWirkung.Positiv;
        List<Reservierung> resTotal = [];
        List<Reservierung> resLoadedTotal = [];
        // resTotal and resLoadedTotal give the merge the reservations of all matching positions of
        // the document, not only this one.
        FillReservierungenFromBeleg(man, beleg, artItem, auspr, resTotal, resLoadedTotal);
        ReservierungInfoData.SynchWithExistingReservierung(wirkung, reservationInfos, reserved, reservedLoaded, resTotal, resLoadedTotal);

        // Freigabe nicht möglich
        reservationInfos.ForEach(p =>
        {
            // Decimal places come from the article's base unit, and non-released stock is set to 0
            // on every row.
            p.MengeNks = artItem.DezimalstellenBasis.ToInt32();
            p.BestandNichtFreigegeben = 0;
        });

        var ret = new ReservierungenInfoList();
        // A row is kept when the release status allows it for production, or when its batch is
        // already reserved by this position, so existing reservations stay in the result.
        ret.AddRange(reservationInfos.Where(r =>
            ReservierungValidator.FresigabeStatusAllowedPps(man, r) ||
            reservedLoaded.Select(x => x.Charge).Contains(r.Charge) || reserved.Select(x => x.Charge).Contains(r.Charge)));

        return ret;
    }

    /// <summary>
    /// Appends to both lists, without clearing them, the reservations of each document position
    /// with the article's number and the given variant, filtered again to that article and variant.
    /// </summary>
    private static void FillReservierungenFromBeleg(Mandant man, Beleg beleg, ArtikelItem artItem, int auspreagungId, List<Reservierung> resTotal, List<Reservierung> resLoadedTotal)
    {
        foreach (var pos in beleg.Positionen.Where(p => p.RessourceNummer == artItem.Artikelnummer && p.AuspraegungsHandle == auspreagungId))
        {
            var res = ReservierungDataPpsFa.Get(man, pos);
            resTotal.AddRange(res.Where(r => r.Artikelnummer == artItem.Artikelnummer && r.AuspraegungId == auspreagungId));

            var resLoaded = ReservierungDataPpsFa.GetLoaded(man, pos);
            resLoadedTotal.AddRange(resLoaded.Where(r => r.Artikelnummer == artItem.Artikelnummer && r.AuspraegungId == auspreagungId));
        }
    }

    /// <summary>
    /// Stores resInfo on the position and then rebuilds its reservations. Each info with Reserve
    /// above 0 updates a matching reservation or adds a new one, and the whole list is saved at the
    /// end.
    /// </summary>
    public static void Set(Mandant man, Beleg beleg, BelegPosition belPos, ReservierungenInfoList resInfo)
    {
        var wirkung = ReservierungWirkung.Positiv;

        ReservierungsFunctions.SetReservierungenInfoPps(belPos, resInfo);

        var item = ArtikelData.Get(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), man.Id, belPos.RessourceNummer, true);

        // Reservations that no info below matches keep the state ResetMenge leaves them in and are
        // saved with the rest.
        var resList = ReservierungDataPpsFa.GetLoaded(man, belPos).Clone();
        resList.ResetMenge();

        foreach (var ri in resInfo.Where(r => r.Reserve > 0))
        {
            Reservierung res;
            // With a shipping unit, the match also needs the same Versandeinheit. Without one, the
            // first non-temporary reservation with the same batch, article and variant is taken,
            // whatever its shipping unit. Existing temporary reservations are never matched.
            if (ri.Versandeinheit.GetValueOrDefault() != 0)
                res = resList.FirstOrDefault(r => r.Charge == ri.Charge
                && r.Artikelnummer == belPos.RessourceNummer
                && r.AuspraegungId == belPos.AuspraegungsHandle && !r.IstTemporaer && r.Versandeinheit == ri.Versandeinheit);
            else
                res = resList.FirstOrDefault(r => r.Charge == ri.Charge && r.Artikelnummer == belPos.RessourceNummer
                && r.AuspraegungId == belPos.AuspraegungsHandle && !r.IstTemporaer);

            if (res == null)
            {
                // A new reservation takes the Positiv effect and the current time as status date.
                res = new Reservierung(man)
                {
                    Artikelnummer = belPos.RessourceNummer,
                    AuspraegungId = belPos.AuspraegungsHandle,
                    Charge = ri.Charge,
                    ReservierungWirkung = wirkung,
                    StatusDatum = DateTime.Now,
                    Ablaufdatum = ri.Expires,
                    Versandeinheit = ri.Versandeinheit,
                };
                resList.Add(res);
            }

            res.MengeLager = ri.Reserve;
            // The base quantity is converted from the stock-unit amount through the article's
            // unit calculation.
            res.MengeBasis = new MengenCalculator(item).GetMengeBasis(ri.Reserve, ArtikelMengenart.Lager);
            res.PlatzID = ri.PlatzID;
            res.ReservierungsId = ri.ReservierungsId;
            res.ErfassungsKey = ri.ErfassungsKey;
            res.IstTemporaer = ri.IstTemporaer;

            // Löschen, wenn reserve = 0.
            res.IstGeloescht = ri.Reserve <= 0;
            res.Ablaufdatum = ri.Expires;
        }

        ReservierungDataPpsFa.Set(man, beleg, belPos, resList);
    }
}
