/*
 * Works on production feedback rows in ELBELORPpsRueckmeldungen with Typ 6 for one batch of an
 * article variant. One method sums the batch quantity, optionally limited to one production
 * document, and another lists the serial numbers recorded with such feedback. A third writes a
 * batch into USER_ChargePalVorlage of a production document in ELBELORPpsFaBelege. All three
 * filter by the client id, and their parameter objects match the @ placeholders by name.
 */
using System.Collections.Generic;
using Renlarex.OfficeLine.Engine;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Wawi.RENROZO.Chargen.Entities.Charge;

namespace belnetor.Sage100.Wawi.RENROZO.Chargen.Data
{
    public static class PpsData
    {
        /// <summary>
        /// Joins feedback and batch rows on client, RueckmeldungID and BatchID, and sums the batch
        /// quantities.
        /// </summary>
        public static decimal GetChargeFertigungsMenge(Mandant man, string artikelnummer, int auspraegungId, string charge, int faBelId = 0)
        {
            var sql = @"SELECT SUM(ELBELORPpsRueckmeldungenChargen.Menge) AS MengeCharge 
                FROM ELBELORPpsRueckmeldungen WITH (ReadUncommitted) 
                INNER JOIN ELBELORPpsRueckmeldungenChargen WITH (ReadUncommitted) 
                 ON ELBELORPpsRueckmeldungenChargen.Mandant = ELBELORPpsRueckmeldungen.Mandant 
                 AND ELBELORPpsRueckmeldungenChargen.RueckmeldungID = ELBELORPpsRueckmeldungen.RueckmeldungID 
                 AND ELBELORPpsRueckmeldungenChargen.BatchID = ELBELORPpsRueckmeldungen.BatchID 
                WHERE ELBELORPpsRueckmeldungen.Mandant = @Mandant 
                AND ELBELORPpsRueckmeldungen.Artikelnummer = @Artikelnummer 
                AND ELBELORPpsRueckmeldungen.AuspraegungID = @AuspraegungID 
                AND ELBELORPpsRueckmeldungen.Typ = 6 
                AND ELBELORPpsRueckmeldungenChargen.Charge = @Charge";
            // With the default faBelId 0 all documents count. A non-zero value appends the BelID
            // condition, and the leading space keeps it apart from the previous line. Example:
            // faBelId 12 adds "AND ... BelID = @BelID"; with 0, BelID is still passed but unused.
            if (faBelId != 0) sql += " AND ELBELORPpsRueckmeldungen.BelID = @BelID";
            var p = new
            {
                Mandant = man.Id,
                Artikelnummer = artikelnummer,
                AuspraegungID = auspraegungId,
                Charge = charge,
                BelID = faBelId
            };
            return man.MainDevice.ExecuteScalar<decimal>(sql, p);
        }

        /// <summary>
        /// Returns one row per feedback and serial number. ChargenMenge sums the batch rows of that
        /// feedback, so a feedback with a batch quantity of 10 and serials S1 and S2 yields two
        /// rows, each with 10. This batch join uses client and RueckmeldungID only, without
        /// BatchID. The inner join to ELBELORPpsRueckmeldungenSerienNr drops feedback without
        /// serial numbers. The left joins leave Matchcode and abaFreigabeStatus NULL when there is
        /// no article or batch master. Meldung is cast to varchar(4096) before MIN, so at most 4096
        /// characters come back. WareneinsatzID -1, Source and Herkunft 'FM' are constants for
        /// every row.
        /// </summary>
        public static IEnumerable<ChargeSeriennummernItem> GetChargeSeriennummern(Mandant man, string artikelnummer, int auspraegungId, string charge)
        {
            var sql = @"SELECT - 1 AS WareneinsatzID 
            , NULL AS MachineID 
            , ELBELORPpsRueckmeldungen.Mandant 
            , ELBELORPpsRueckmeldungen.RueckmeldungID AS RueckmeldungID 
            , ELBELORPpsRueckmeldungen.Artikelnummer AS Artikelnummer 
            , ELBELORPpsRueckmeldungen.AuspraegungID AS AuspraegungID 
            , MIN(ELBELORArtikel_FM.Matchcode) AS Matchcode 
            , ELBELORPpsRueckmeldungenChargen.Charge AS Charge 
            , SUM(ELBELORPpsRueckmeldungenChargen.Menge) AS ChargenMenge 
            , MIN(CAST(ELBELORPpsRueckmeldungen.Meldung AS varchar(4096))) AS Bemerkungen 
            , NULL AS StatusBearbeiter 
            , NULL AS StatusDatum 
            , MIN(ELBELORChargen_FM.abaFreigabeStatus) AS abaFreigabeStatus 
            , 'ELBELORPpsRueckmeldungen' AS Source 
            , 'FM' AS Herkunft 
            , MIN(ELBELORPpsRueckmeldungen.DatumZeitStart) AS Datum 
            , MIN(ELBELORPpsRueckmeldungen.BelID) AS FABelID 
            , ELBELORPpsRueckmeldungenSerienNr.Seriennummer 
            FROM ELBELORPpsRueckmeldungen WITH (ReadUncommitted) 
            INNER JOIN ELBELORPpsRueckmeldungenChargen WITH (ReadUncommitted) 
                ON ELBELORPpsRueckmeldungen.Mandant = ELBELORPpsRueckmeldungenChargen.Mandant 
                AND ELBELORPpsRueckmeldungen.RueckmeldungID = ELBELORPpsRueckmeldungenChargen.RueckmeldungID 
            INNER JOIN ELBELORPpsRueckmeldungenSerienNr 
                ON ELBELORPpsRueckmeldungen.Mandant = ELBELORPpsRueckmeldungenSerienNr.Mandant 
                AND ELBELORPpsRueckmeldungen.RueckmeldungID = ELBELORPpsRueckmeldungenSerienNr.RueckmeldungID 
            LEFT OUTER JOIN ELBELORArtikel AS ELBELORArtikel_FM WITH (ReadUncommitted) 
                ON ELBELORArtikel_FM.Mandant = ELBELORPpsRueckmeldungen.Mandant 
                AND ELBELORArtikel_FM.Artikelnummer = ELBELORPpsRueckmeldungen.Artikelnummer 
            LEFT OUTER JOIN ELBELORChargen AS ELBELORChargen_FM WITH (ReadUncommitted) 
                ON ELBELORPpsRueckmeldungen.Mandant = ELBELORChargen_FM.Mandant 
                AND ELBELORPpsRueckmeldungen.Artikelnummer = ELBELORChargen_FM.Artikel 
                AND ELBELORPpsRueckmeldungen.AuspraegungID = ELBELORChargen_FM.AuspraegungID AND ELBELORPpsRueckmeldungenChargen.Charge = ELBELORChargen_FM.Charge 
            WHERE ELBELORPpsRueckmeldungen.Mandant = @Mandant 
            AND ELBELORPpsRueckmeldungen.Artikelnummer = @Artikelnummer 
            AND ELBELORPpsRueckmeldungen.AuspraegungID = @AuspraegungID 
            AND ELBELORPpsRueckmeldungen.Typ = 6 
            AND ELBELORPpsRueckmeldungenChargen.Charge = @Charge 
            GROUP BY ELBELORPpsRueckmeldungen.Mandant 
            , ELBELORPpsRueckmeldungen.Artikelnummer 
            , ELBELORPpsRueckmeldungen.AuspraegungID 
            , ELBELORPpsRueckmeldungenChargen.Charge 
            , ELBELORPpsRueckmeldungenSerienNr.Seriennummer 
            , ELBELORPpsRueckmeldungen.RueckmeldungID";
            var p = new
            {
                Mandant = man.Id,
                Artikelnummer = artikelnummer,
                AuspraegungID = auspraegungId,
                Charge = charge
            };
            return man.MainDevice.Query<ChargeSeriennummernItem>(sql, p);
        }

        public static void SaveChargeToFertigungsauftrag(Mandant mandant, int belId, string charge)
        {
            var sql = @"update ELBELORPpsFaBelege set USER_ChargePalVorlage = @charge where Mandant = @Mandant and BelID = @belId";
            var param = new
            {
                Mandant = mandant.Id,
                belId = belId,
                charge = charge
            };
            mandant.MainDevice.Execute(sql, param);
        }
    }
}
