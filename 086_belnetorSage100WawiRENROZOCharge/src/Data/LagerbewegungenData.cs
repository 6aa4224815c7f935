/*
 * Returns the storage place bookings of one batch of an article variant for a client, ordered by
 * BuchungsID. A single query joins each booking with its batch rows, its movement type and the
 * article master, which supplies the storage unit and decimal places. It then adds the short names
 * of the source and target places and the job text via subselects. Only bookings with Status 0 are
 * returned, and rows are mapped onto ChargeLagerbewegungenItem.
 */
using System.Collections.Generic;
using Renlarex.OfficeLine.Engine;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Wawi.RENROZO.Chargen.Entities.Charge;

namespace belnetor.Sage100.Wawi.RENROZO.Chargen.Data
{
    public static class LagerbewegungenData
    {
        public static IEnumerable<ChargeLagerbewegungenItem> GetChargeLagerbewegungen(Mandant man, string artikelnummer, int auspraegungId, string charge)
        {
            // Because the batch row is filtered to @Charge, a booking appears once for each of its
            // matching batch rows. MengeCharge is the batch share, while MengeBasis and MengeLager
            // are the quantities of the whole booking. The inner joins drop bookings without a
            // movement type or article row; the movement type join uses Bewegungsart only, not the
            // client. Each subselect yields NULL when no place or job matches. If more than one
            // row matches, SQL Server raises an error, so PlatzID and Job must be unique per
            // client.
            var sql = @"SELECT ELBELORLagerplatzbuchungen.Mandant, ELBELORLagerplatzbuchungen.BuchungsID, ELBELORLagerplatzbuchungen.Job
                , ELBELORLagerplatzbuchungen.Artikelnummer, ELBELORLagerplatzbuchungen.AuspraegungID, ELBELORLagerplatzbuchungen.BestandsID
                , ELBELORLagerplatzbuchungen.Bewegungsart, ELBELORLagerbewegungsarten.Bezeichnung AS BewegungsartBezeichnung
                , ELBELORLagerplatzbuchungen.HerkunftsLPKennung, ELBELORLagerplatzbuchungen.ZielLPKennung
                , ELBELORLagerplatzbuchungen.MengeBasis, ELBELORLagerplatzbuchungen.MengeLager, ELBELORLagerplatzbuchungen.Bewegungsdatum
                , ELBELORLagerplatzbuchungenChargen.Charge, ELBELORLagerplatzbuchungenChargen.Menge AS MengeCharge
                , ELBELORLagerplatzbuchungen.Intern
                , ELBELORArtikel.Lagermengeneinheit AS MengeLagerEinheit, ELBELORArtikel.DezimalstellenLager AS MengeLagerNks
                , (SELECT p.Kurzbezeichnung
                   FROM ELBELORLagerplaetze p
                   WHERE p.Mandant = ELBELORLagerplatzbuchungen.Mandant AND p.PlatzID = ELBELORLagerplatzbuchungen.HerkunftsLPKennung) AS HerkunftsLagerplatz
                , (SELECT p.Kurzbezeichnung
                   FROM ELBELORLagerplaetze p
                   WHERE p.Mandant = ELBELORLagerplatzbuchungen.Mandant AND p.PlatzID = ELBELORLagerplatzbuchungen.ZielLPKennung) AS ZielLagerplatz
                , (SELECT t.Standardtext
                   FROM ELBELORLagerplatzbuchungenJobs t
                   WHERE t.Mandant = ELBELORLagerplatzbuchungen.Mandant AND t.Job = ELBELORLagerplatzbuchungen.Job) AS LagerjobText
                FROM ELBELORLagerplatzbuchungen WITH (ReadUnCommitted) 
                INNER JOIN ELBELORLagerplatzbuchungenChargen WITH (ReadUnCommitted) 
                    ON ELBELORLagerplatzbuchungenChargen.Mandant = ELBELORLagerplatzbuchungen.Mandant 
                    AND ELBELORLagerplatzbuchungenChargen.BuchungsID = ELBELORLagerplatzbuchungen.BuchungsID 
                INNER JOIN ELBELORLagerbewegungsarten WITH (ReadUnCommitted) 
                    ON ELBELORLagerbewegungsarten.Bewegungsart = ELBELORLagerplatzbuchungen.Bewegungsart 
                INNER JOIN ELBELORArtikel WITH (ReadUnCommitted) 
                    ON ELBELORArtikel.Mandant = ELBELORLagerplatzbuchungen.Mandant 
                    AND ELBELORArtikel.Artikelnummer = ELBELORLagerplatzbuchungen.Artikelnummer
                WHERE ELBELORLagerplatzbuchungen.Mandant = @Mandant 
                AND ELBELORLagerplatzbuchungen.Artikelnummer = @Artikelnummer
                AND ELBELORLagerplatzbuchungen.AuspraegungID = @AuspraegungID
                AND ELBELORLagerplatzbuchungenChargen.Charge = @Charge
                AND ELBELORLagerplatzbuchungen.Status = 0
                ORDER BY ELBELORLagerplatzbuchungen.BuchungsID";
            var p = new
            {
                Mandant = man.Id,
                Artikelnummer = artikelnummer,
                AuspraegungID = auspraegungId,
                Charge = charge
            };
            // The property names of p match the @ placeholders in the query.
            return man.MainDevice.Query<ChargeLagerbewegungenItem>(sql, p);
        }
    }
}
