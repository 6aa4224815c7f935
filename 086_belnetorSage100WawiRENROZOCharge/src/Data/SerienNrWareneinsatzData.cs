/*
 * Builds and runs one SQL Server query that lists serial-number consumption records linked to a
 * single charge, given by client, article number, variant ID and charge. The public method picks
 * one of two private builders by direction. The In builder matches the charge against
 * ELBELORChargen and the article side of dalnoViaWareneinsatz. The Out builder matches it against
 * the WE columns of dalnoViaWareneinsatz. Each builder assembles a grouped SELECT over manual
 * records from abaSeriennummernWareneinsatz, can UNION a second SELECT over production feedback
 * tables, can add palette columns and joins, and can wrap everything in an outer summary query.
 */
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Wawi.RENROZO.Chargen.Entities;
using belnetor.Sage100.Wawi.RENROZO.Chargen.Entities.Charge;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;
using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.Diagnostics.CodeAnalysis;

namespace belnetor.Sage100.Wawi.RENROZO.Chargen.Data
{
    /// <summary>
    /// Every member is static and the only fields are two integer constants, so calls share no
    /// state and need no particular order.
    /// </summary>
    public static class SerienNrWareneinsatzData
    {
        /// <summary>
        /// Inlined as a literal into the feedback WHERE clauses to select ELBELORPpsRueckmeldungen
        /// rows whose Typ equals it. The In builder applies it to the outer feedback row, and the
        /// Out builder applies it to the unaliased row that must carry the queried article and
        /// charge.
        /// </summary>
        private const int RueckmeldungTypProduktiv = 2;
        /// <summary>
        /// Inlined into the In builder's tChargenIN subquery and into the Out builder's filter on
        /// the _FM alias. In both, rows of this Typ are tied to the Produktiv rows through a shared
        /// BelID.
        /// </summary>
        private const int RueckmeldungTypVerbrauchsbuchung = 6;

        #region Charge

        /// <summary>
        /// Builds the SQL text with the builder chosen by wareneinsatzIn, then hands it with a
        /// parameter object to man.MainDevice.Query typed as ChargeSerienNrWareneinsatzItem and
        /// returns that call's result as it is. mitPpsRueck adds the feedback UNION branch and
        /// mitPaletten adds the palette columns. A maxAnzahlRueckmeldungen above zero caps the
        /// feedback branch. noDetails replaces the detail rows with grouped summary rows that carry
        /// a COUNT column named AnzahlWE.
        /// </summary>
        public static IEnumerable<ChargeSerienNrWareneinsatzItem> GetChargeChargenSerienNrWareneinsatzInOut(Mandant man,
           bool wareneinsatzIn, string artikelnummer, int auspraegungId, string charge, bool mitPpsRueck, bool mitPaletten, int maxAnzahlRueckmeldungen, bool noDetails)
        {
            // Both branches of the if assign this variable, so it always holds a full statement
            // before the query runs.
            string sql;
            if (wareneinsatzIn)
            {
                // In direction: rows whose charge matches ELBELORChargen and the Artikelnummer,
                // AuspraegungID and Charge columns of dalnoViaWareneinsatz.
                sql = GetRecordSourceChargenSerienNrWareneinsatzIn(mitPpsRueck, mitPaletten, maxAnzahlRueckmeldungen, "", noDetails);
            }
            else
            {
                // Out direction: rows where the given article, variant and charge appear as
                // WEArtikelnummer, WEAuspraegungID and WECharge of dalnoViaWareneinsatz.
                sql = GetRecordSourceChargenSerienNrWareneinsatzOut(mitPpsRueck, mitPaletten, maxAnzahlRueckmeldungen, "", noDetails);
            }
            // The property names are spelled like the @Mandant, @Artikelnummer, @AuspraegungID and
            // @Charge placeholders used in both builders' WHERE clauses, including the feedback
            // branch. Renaming one side without the other leaves a placeholder without a value.
            // The article, variant and charge values reach the SQL only through this object and
            // are never concatenated into the text. Mandant comes from man.Id.
            return man.MainDevice.Query<ChargeSerienNrWareneinsatzItem>(sql,
                    new
                    {
                        Mandant = man.Id,
                        Artikelnummer = artikelnummer,
                        // ReSharper disable once RedundantAnonymousTypePropertyName
                        AuspraegungID = auspraegungId,
                        Charge = charge
                    });
        }



        /// <summary>
        /// Builds the In query text without running it. The steps run in this order: the manual
        /// SELECT with its WHERE, optional clauseAnd and GROUP BY; then the optional UNION feedback
        /// SELECT with its own WHERE, clauseAnd and GROUP BY; then the optional summary wrapper.
        /// ORDER BY comes last, so it applies to the whole union or to the wrapper. Appending it
        /// before the wrapper step would put it inside a derived table, which SQL Server rejects
        /// without TOP.
        /// </summary>
        private static string GetRecordSourceChargenSerienNrWareneinsatzIn(bool mitPpsRueck, bool mitPaletten, int maxAnzahlRueckmeldungen, string clauseAnd, bool noDetails)
        {
            // Because this is a const false, the ternary that adds the
            // ELBELORPpsSeriennummernZuordnung join below always yields an empty string, and that
            // join never reaches the query. Setting it to true adds an INNER JOIN, which would
            // drop every feedback row without a matching serial-number assignment.
            const bool mitKettenstuecklistenDaten = false;
            // Manual branch. It starts at ELBELORChargen filtered by the four parameters, joins
            // the dalnoViaWareneinsatz rows of that charge, then joins the
            // abaSeriennummernWareneinsatz records whose MachineIdCharge and WareneinsatzIdCharge
            // point at those rows. Every column outside the GROUP BY is wrapped in MIN so the
            // grouped SELECT stays valid. Bemerkungen is cast to varchar(4096) before MIN, so
            // longer remarks are cut to 4096 characters. WEMenge is a fixed 0 here. Every table
            // hint reads uncommitted data, so rows of open transactions can appear.
            string strSql = @"SELECT abaSeriennummernWareneinsatz.WareneinsatzID AS WareneinsatzID, abaSeriennummernWareneinsatz.MachineID AS MachineID, abaSeriennummernWareneinsatz.WareneinsatzIdCharge AS WareneinsatzIdCharge, abaSeriennummernWareneinsatz.MachineIdCharge AS MachineIdCharge, abaSeriennummernWareneinsatz.Mandant AS Mandant, abaSeriennummernWareneinsatz.Artikelnummer AS Artikelnummer, abaSeriennummernWareneinsatz.AuspraegungID AS AuspraegungID, MIN(ELBELORArtikel_1.Matchcode) AS Matchcode, dalnoViaWareneinsatz.Charge AS Charge, abaSeriennummernWareneinsatz.Seriennummer AS Seriennummer, abaSeriennummernWareneinsatz.WEArtikelnummer AS WEArtikelnummer, abaSeriennummernWareneinsatz.WEAuspraegungID AS WEAuspraegungID, MIN(ELBELORArtikel_WE.Matchcode) AS WEMatchcode, dalnoViaWareneinsatz.WECharge AS WECharge, abaSeriennummernWareneinsatz.WESeriennummer AS WESeriennummer, 0 AS WEMenge, MIN(CAST(abaSeriennummernWareneinsatz.Bemerkungen AS varchar(4096))) AS Bemerkungen" +
                @", MIN(abaSeriennummernWareneinsatz.Datum) AS Datum, MIN(abaSeriennummernWareneinsatz.FABelID) AS FABelID, MIN(abaSeriennummernWareneinsatz.Arbeitsplatznummer) AS Arbeitsplatznummer, MIN(abaSeriennummernWareneinsatz.StatusBearbeiter) AS StatusBearbeiter, MIN(abaSeriennummernWareneinsatz.StatusDatum) AS StatusDatum, MIN(abaSeriennummern_WE.abaFreigabeStatus) AS abaFreigabeStatus" +
                @", 'abaSeriennummernWareneinsatz' AS Source, 'Manuell' AS Herkunft" +
                (!mitPaletten ? "" : @", MIN(abaSeriennummernWareneinsatzPal.Versandeinheit) AS Versandeinheit, MIN(abaSeriennummernWareneinsatzPal.Belegjahr) AS Belegjahr, MIN(abaPaletten.PalID) AS PalID, abaPaletten.GUID, MIN(abaPaletten.Herstellungsdatum) AS Herstellungsdatum, MIN(abaPaletten.LagerplatzID) AS LagerplatzID, MIN(abaPaletten.Freigabedatum) AS Freigabedatum, MIN(abaPaletten.FreigabeStatus) AS FreigabeStatus, MIN(abaPaletten.IstFreigegeben) AS IstFreigegeben, MIN(abaPaletten.IstInBestand) AS IstInBestand, MIN(abaPaletten.IstGeloescht) AS IstGeloescht, MIN(abaPalettenPos.Artikelnummer) AS PalPosArtikelnummer, MIN(abaPalettenPos.AuspraegungID) AS PalPosAuspraegungID, MIN(abaPalettenPos.Menge) AS PalPosMenge, MIN(abaPalettenPosSerienNr.Seriennummer) AS PalPosSnSeriennummer, MIN(abaPalettenPosSerienNr.Menge) AS MengeSeriennummer" +
                @", Status = Case MIN(abaPaletten.IstGeloescht) WHEN 0 THEN
                        CASE MIN(abaPaletten.Aktiv)
                        WHEN 0 THEN 'Inaktiv' ELSE '' END ELSE 'Gelöscht' END") + @"
 FROM ELBELORChargen  WITH (ReadUncommitted)
INNER JOIN dalnoViaWareneinsatz  WITH (ReadUncommitted) 
 ON (dalnoViaWareneinsatz.Mandant = ELBELORChargen.Mandant)
 AND (dalnoViaWareneinsatz.Artikelnummer = ELBELORChargen.Artikel)
 AND (dalnoViaWareneinsatz.AuspraegungID = ELBELORChargen.AuspraegungID)
 AND (dalnoViaWareneinsatz.Charge = ELBELORChargen.Charge)
INNER JOIN abaSeriennummernWareneinsatz WITH (ReadUncommitted) 
 ON (abaSeriennummernWareneinsatz.Mandant   = dalnoViaWareneinsatz.Mandant)
 AND (abaSeriennummernWareneinsatz.MachineIdCharge = dalnoViaWareneinsatz.MachineID)
 AND (abaSeriennummernWareneinsatz.WareneinsatzIdCharge = dalnoViaWareneinsatz.WareneinsatzID)" +
                         (!mitPaletten ? "" : @" 
 LEFT JOIN abaSeriennummernWareneinsatzPal WITH (ReadUncommitted)
  ON abaSeriennummernWareneinsatzPal.Mandant = abaSeriennummernWareneinsatz.Mandant
  AND abaSeriennummernWareneinsatzPal.WareneinsatzID = abaSeriennummernWareneinsatz.WareneinsatzID
  AND abaSeriennummernWareneinsatzPal.MachineID = abaSeriennummernWareneinsatz.MachineID
 LEFT JOIN abaPaletten WITH (ReadUnCommitted)
  ON (abaPaletten.Mandant = abaSeriennummernWareneinsatzPal.Mandant)
  AND (abaPaletten.Versandeinheit = abaSeriennummernWareneinsatzPal.Versandeinheit)
  AND (abaPaletten.Belegjahr = abaSeriennummernWareneinsatzPal.Belegjahr)
 LEFT JOIN abaPalettenPos WITH (ReadUnCommitted)
   ON (abaPaletten.Mandant = abaPalettenPos.Mandant)
   AND (abaPaletten.Versandeinheit = abaPalettenPos.Versandeinheit)
   AND (abaPaletten.Belegjahr = abaPalettenPos.Belegjahr)
 LEFT JOIN abaPalettenPosSerienNr WITH (ReadUnCommitted)
   ON (abaPalettenPos.Mandant = abaPalettenPosSerienNr.Mandant)
   AND (abaPalettenPos.Versandeinheit = abaPalettenPosSerienNr.Versandeinheit)
   AND (abaPalettenPos.Belegjahr = abaPalettenPosSerienNr.Belegjahr)
   AND (abaPalettenPos.StID = abaPalettenPosSerienNr.StID)") + @"
 LEFT OUTER JOIN ELBELORArtikel ELBELORArtikel_1  WITH (ReadUncommitted)
  ON ELBELORArtikel_1.Mandant = abaSeriennummernWareneinsatz.Mandant
  AND ELBELORArtikel_1.Artikelnummer = abaSeriennummernWareneinsatz.Artikelnummer
 LEFT OUTER JOIN ELBELORArtikel ELBELORArtikel_WE  WITH (ReadUncommitted)
  ON ELBELORArtikel_WE.Mandant = abaSeriennummernWareneinsatz.Mandant
  AND ELBELORArtikel_WE.Artikelnummer = abaSeriennummernWareneinsatz.WEArtikelnummer" +
                @" 
 LEFT JOIN abaSeriennummern AS abaSeriennummern_WE  WITH (ReadUncommitted)
  ON (abaSeriennummernWareneinsatz.Mandant = abaSeriennummern_WE.Mandant)
  AND (abaSeriennummernWareneinsatz.Artikelnummer = abaSeriennummern_WE.Artikelnummer)
  AND (abaSeriennummernWareneinsatz.AuspraegungID = abaSeriennummern_WE.AuspraegungID)
  AND (abaSeriennummernWareneinsatz.Seriennummer = abaSeriennummern_WE.Seriennummer)" + @"
WHERE ELBELORChargen.Mandant = @Mandant
AND ELBELORChargen.Artikel = @Artikelnummer
AND ELBELORChargen.AuspraegungID = @AuspraegungID
AND ELBELORChargen.Charge = @Charge";

            // clauseAnd is pasted in as raw SQL after the parameter filters, so it may name any
            // alias joined above. It is skipped when null, empty or whitespace.
            if (!String.IsNullOrWhiteSpace(clauseAnd)) strSql += " AND " + clauseAnd;

            // With mitPaletten the groups also split by Versandeinheit, Belegjahr, PalID and GUID,
            // so one manual record yields one row per distinct palette key set. GUID is a grouping
            // key, which matches its bare use in the palette SELECT list. In that list, Status
            // maps MIN(IstGeloescht) 0 with MIN(Aktiv) 0 to 'Inaktiv', maps IstGeloescht 0 with
            // any other Aktiv to '', and maps anything else to 'Gelöscht'. When no palette joins,
            // MIN(IstGeloescht) is NULL, matches no WHEN, and also gives 'Gelöscht'.
            strSql += @"
GROUP BY abaSeriennummernWareneinsatz.WareneinsatzID, abaSeriennummernWareneinsatz.MachineID, abaSeriennummernWareneinsatz.WareneinsatzIdCharge, abaSeriennummernWareneinsatz.MachineIdCharge, abaSeriennummernWareneinsatz.Mandant, abaSeriennummernWareneinsatz.Artikelnummer, abaSeriennummernWareneinsatz.AuspraegungID, dalnoViaWareneinsatz.Charge, abaSeriennummernWareneinsatz.Seriennummer, abaSeriennummernWareneinsatz.WEArtikelnummer, abaSeriennummernWareneinsatz.WEAuspraegungID, dalnoViaWareneinsatz.WECharge, abaSeriennummernWareneinsatz.WESeriennummer"
                          + (!mitPaletten ? "" : @", abaSeriennummernWareneinsatzPal.Versandeinheit, abaSeriennummernWareneinsatzPal.Belegjahr, abaPaletten.PalID, abaPaletten.GUID");

            // UNION pairs columns by position and takes the column names from the first SELECT.
            // The feedback SELECT must therefore list the same number of columns in the same
            // order, with NULL in each palette column when mitPaletten is set. Adding a column to
            // one branch means adding it to the other and to the summary wrapper. UNION, unlike
            // UNION ALL, also drops rows that are identical across both branches.
            if (mitPpsRueck) {
                strSql += @"
UNION";
                // TOP n belongs to the feedback SELECT only and that SELECT has no ORDER BY of its
                // own. When more than n groups qualify, which n are kept is therefore not fixed.
                // Zero or a negative value leaves the branch unlimited. Example: 50 produces
                // "SELECT TOP 50".
                if (maxAnzahlRueckmeldungen > 0) strSql += " SELECT TOP " + maxAnzahlRueckmeldungen; else strSql += " SELECT";

                // WareneinsatzID -1 together with Source 'ELBELORPpsRueckmeldungen' marks feedback
                // rows, which have no consumption record of their own. WEMenge is SUM(1), so it
                // holds the number of joined rows per group.
                strSql += @"
(-1)  AS WareneinsatzID, NULL AS MachineID, -1  AS WareneinsatzIdCharge, NULL AS MachineIdCharge, ELBELORPpsRueckmeldungen.Mandant AS Mandant, tChargenIN.Artikel AS Artikelnummer, tChargenIN.AuspraegungID AS AuspraegungID, MIN(ELBELORArtikel_1.Matchcode) AS Matchcode, tChargenIN.Charge AS Charge, tChargenIN.Seriennummer AS Seriennummer, ELBELORPpsRueckmeldungen.Artikelnummer AS WEArtikelnummer, ELBELORPpsRueckmeldungen.AuspraegungID AS WEAuspraegungID, MIN(ELBELORArtikel_WE.Matchcode) AS WEMatchcode, ELBELORPpsRueckmeldungenChargen.Charge AS WECharge, ELBELORPpsRueckmeldungenSerienNr.Seriennummer AS WESeriennummer, SUM(1) AS WEMenge, MIN(CAST(ELBELORPpsRueckmeldungen.Meldung AS varchar(4096))) AS Bemerkungen" +
                  @", MIN(ELBELORPpsRueckmeldungen.DatumErstellt) AS Datum, MIN(ELBELORPpsRueckmeldungen.BelID) AS FABelID, MIN(ELBELORPpsRueckmeldungen.Arbeitsplatznummer) AS Arbeitsplatznummer, NULL AS StatusBearbeiter, NULL AS StatusDatum, MIN(abaSeriennummern_WE.abaFreigabeStatus) AS abaFreigabeStatus" +
                @", 'ELBELORPpsRueckmeldungen' AS Source, 'Material-RM' AS Herkunft" +
                (!mitPaletten ? "" : @", NULL AS Versandeinheit, NULL AS Belegjahr, NULL AS PalID, NULL AS GUID, NULL AS Herstellungsdatum, NULL AS LagerplatzID, NULL AS Freigabedatum, NULL AS FreigabeStatus, NULL AS IstFreigegeben, NULL AS IstInBestand, NULL AS IstGeloescht, NULL AS PalPosArtikelnummer, NULL AS PalPosAuspraegungID, NULL AS PalPosMenge, NULL AS PalPosSnSeriennummer, NULL AS MengeSeriennummer, NULL AS Status") + @" 
 FROM ELBELORPpsRueckmeldungen  WITH (ReadUncommitted)
INNER JOIN ELBELORPpsRueckmeldungenSerienNr  WITH (ReadUncommitted) 
 ON ELBELORPpsRueckmeldungenSerienNr.Mandant = ELBELORPpsRueckmeldungen.Mandant
 AND ELBELORPpsRueckmeldungenSerienNr.RueckmeldungID = ELBELORPpsRueckmeldungen.RueckmeldungID
 LEFT JOIN ELBELORPpsRueckmeldungenChargen WITH (ReadUncommitted) 
 ON ELBELORPpsRueckmeldungenChargen.Mandant = ELBELORPpsRueckmeldungenSerienNr.Mandant
 AND ELBELORPpsRueckmeldungenChargen.RueckmeldungID = ELBELORPpsRueckmeldungenSerienNr.RueckmeldungID 
 LEFT JOIN    
    (
     SELECT tr.Mandant, tr.BelId, tCh.Charge, tCh.Artikel, tCh.AuspraegungID 
        , MIN(trs.Seriennummer) AS Seriennummer 
        , MIN(trs.RueckmeldungID) AS RueckmeldungID
        FROM ELBELORChargen tCh WITH (ReadUncommitted) 
        INNER JOIN ELBELORPpsRueckmeldungenChargen trc WITH (ReadUncommitted)  
            ON tCh.Mandant = trc.Mandant 
            AND tCh.Charge = trc.Charge 
        INNER JOIN  ELBELORPpsRueckmeldungen tr WITH (ReadUncommitted) 
            ON trc.Mandant = tr.Mandant 
            AND trc.RueckmeldungID = tr.RueckmeldungID 
            AND tr.Artikelnummer = tCh.Artikel 
            AND tr.AuspraegungID = tCh.AuspraegungID 
        LEFT OUTER JOIN ELBELORPpsRueckmeldungenSerienNr trs WITH (ReadUncommitted) 
            ON trs.Mandant = tr.Mandant 
            AND trs.RueckmeldungID = tr.RueckmeldungID" + @"
        WHERE tr.Typ = " + RueckmeldungTypVerbrauchsbuchung + @"
        GROUP BY tr.Mandant, tr.BelId, tCh.Charge, tCh.Artikel, tCh.AuspraegungID, trs.Seriennummer
    ) AS tChargenIN 
    ON tChargenIN.Mandant = ELBELORPpsRueckmeldungen.Mandant
    AND tChargenIN.BelID = ELBELORPpsRueckmeldungen.BelId" + @"
    LEFT JOIN ELBELORChargen WITH (ReadUncommitted)
       ON ELBELORChargen.Mandant = tChargenIN.Mandant
       AND ELBELORChargen.Artikel = tChargenIN.Artikel
       AND ELBELORChargen.AuspraegungID = tChargenIN.AuspraegungID
       AND ELBELORChargen.Charge = tChargenIN.Charge
 LEFT OUTER JOIN ELBELORArtikel ELBELORArtikel_1  WITH (ReadUncommitted)
   ON ELBELORArtikel_1.Mandant = tChargenIN.Mandant
   AND ELBELORArtikel_1.Artikelnummer = tChargenIN.Artikel
 LEFT OUTER JOIN ELBELORArtikel ELBELORArtikel_WE  WITH (ReadUncommitted)
   ON ELBELORArtikel_WE.Mandant = ELBELORPpsRueckmeldungen.Mandant
   AND ELBELORArtikel_WE.Artikelnummer = ELBELORPpsRueckmeldungen.Artikelnummer" +
                    @"
 LEFT JOIN abaSeriennummern AS abaSeriennummern_WE  WITH (ReadUncommitted)
  ON (ELBELORPpsRueckmeldungen.Mandant = abaSeriennummern_WE.Mandant)
  AND (ELBELORPpsRueckmeldungen.Artikelnummer = abaSeriennummern_WE.Artikelnummer)
  AND (ELBELORPpsRueckmeldungen.AuspraegungID = abaSeriennummern_WE.AuspraegungID)
  AND (ELBELORPpsRueckmeldungenSerienNr.Seriennummer = abaSeriennummern_WE.Seriennummer)" +

                    (mitKettenstuecklistenDaten == false ? "" :
                    @" INNER JOIN ELBELORPpsSeriennummernZuordnung tsz WITH (ReadUncommitted) 
    ON tsz.Mandant = ELBELORPpsRueckmeldungenSerienNr.Mandant
    AND tsz.RueckmeldungID = ELBELORPpsRueckmeldungenSerienNr.RueckmeldungID
    AND tsz.SerienNrFather = ELBELORPpsRueckmeldungenSerienNr.Seriennummer
    AND tsz.ArtikelnummerChild = tChargenIN.Artikel
    AND tsz.AuspraegungIdChild = tChargenIN.AuspraegungID
    AND CONVERT(varchar(50), tsz.SerienNrChild) = tChargenIN.Seriennummer
    AND tsz.BelIDFa = tChargenIN.BelID") +

                @"
WHERE ELBELORPpsRueckmeldungen.Mandant = @Mandant"
                + @" AND ELBELORPpsRueckmeldungen.Typ = " + RueckmeldungTypProduktiv + @" "
                + @" AND tChargenIN.Artikel = @Artikelnummer
AND tChargenIN.AuspraegungID = @AuspraegungID
AND tChargenIN.Charge = @Charge";
                // The feedback WHERE already requires tChargenIN.Artikel, AuspraegungID and Charge
                // to equal the parameters. This turns the LEFT JOIN to tChargenIN into a match
                // that must succeed, so each kept row pairs a Produktiv feedback with a
                // Verbrauchsbuchung feedback of the same BelID. That feedback must carry the
                // queried charge in ELBELORPpsRueckmeldungenChargen. clauseAnd is appended to this
                // WHERE in the same way as in the manual branch.
                if (!String.IsNullOrWhiteSpace(clauseAnd)) strSql += " AND " + clauseAnd;

                // Feedback rows are grouped by client, by the article, variant, charge and serial
                // from tChargenIN, and by the Produktiv row's article, variant, charge and serial.
                // When the LEFT JOIN to ELBELORPpsRueckmeldungenChargen finds no charge, WECharge
                // is NULL and those rows form their own group.
                strSql += @"
GROUP BY ELBELORPpsRueckmeldungen.Mandant, tChargenIN.Artikel, tChargenIN.AuspraegungID, tChargenIN.Charge, tChargenIN.Seriennummer, ELBELORPpsRueckmeldungen.Artikelnummer, ELBELORPpsRueckmeldungen.AuspraegungID, tChargenIN.Charge, ELBELORPpsRueckmeldungenChargen.Charge, ELBELORPpsRueckmeldungenSerienNr.Seriennummer";
            }

            // Summary mode: the detail query is nested inside an outer SELECT that groups it again
            // and counts the detail rows of each group as AnzahlWE.
            if (noDetails) {
                // The outer query groups by client, article, variant, charge, WE article, WE
                // variant and WE serial, plus the palette keys when mitPaletten is set. WECharge
                // and Seriennummer are not grouping keys here and come out as MIN. WEMenge is
                // summed: two manual rows (WEMenge 0 each) and one feedback row with WEMenge 3
                // give AnzahlWE 3 and WEMenge 3. With mitPaletten, the WHERE keeps only rows with
                // a Versandeinheit. That removes every feedback row, since that branch puts NULL
                // there, and every manual row without a palette.
                string strSQLInner = @" SELECT COUNT(1) AS AnzahlWE, MIN(tWE.Mandant) AS Mandant" +
                                     @", MIN(tWE.MachineID) AS MachineID, MIN(tWE.WareneinsatzID) AS WareneinsatzID, MIN(tWE.MachineIdCharge) AS MachineIdCharge, MIN(tWE.WareneinsatzIdCharge) AS WareneinsatzIdCharge" +
                                     @", MIN(tWE.Artikelnummer) AS Artikelnummer, MIN(tWE.AuspraegungID) AS AuspraegungID, MIN(tWE.Matchcode) AS Matchcode, MIN(tWE.Charge) AS Charge, MIN(tWE.Seriennummer) AS Seriennummer" +
                                     @", MIN(tWE.WEArtikelnummer) AS WEArtikelnummer, MIN(tWE.WEAuspraegungID) AS WEAuspraegungID, MIN(tWE.WEMatchcode) AS WEMatchcode, MIN(tWE.WECharge) AS WECharge, MIN(tWE.WESeriennummer) AS WESeriennummer, SUM(tWE.WEMenge) AS WEMenge" +
                                     @", MIN(tWE.Bemerkungen) AS Bemerkungen, MIN(tWE.Datum) AS Datum, MIN(tWE.FABelID) AS FABelID, MIN(tWE.Arbeitsplatznummer) AS Arbeitsplatznummer, MIN(tWE.StatusBearbeiter) AS StatusBearbeiter" +
                                     @", MIN(tWE.StatusDatum) AS StatusDatum, MIN(tWE.abaFreigabeStatus) AS abaFreigabeStatus, MIN(tWE.Source) AS Source, MIN(tWE.Herkunft) AS Herkunft" +
                                     (!mitPaletten ? "" : @", MIN(tWE.Versandeinheit) AS Versandeinheit, MIN(tWE.Belegjahr) AS Belegjahr, MIN(tWE.PalID) AS PalID, tWE.GUID, MIN(tWE.Herstellungsdatum) AS Herstellungsdatum, MIN(tWE.LagerplatzID) AS LagerplatzID, MIN(tWE.Freigabedatum) AS Freigabedatum, MIN(tWE.FreigabeStatus) AS FreigabeStatus" +
                                     @", MIN(tWE.IstFreigegeben) AS IstFreigegeben, MIN(tWE.IstInBestand) AS IstInBestand, MIN(tWE.IstGeloescht) AS IstGeloescht, MIN(tWE.PalPosArtikelnummer) AS PalPosArtikelnummer, MIN(tWE.PalPosAuspraegungID) AS PalPosAuspraegungID" +
                                     @", MIN(tWE.PalPosMenge) AS PalPosMenge, MIN(tWE.PalPosSnSeriennummer) AS PalPosSnSeriennummer, MIN(tWE.MengeSeriennummer) AS MengeSeriennummer" +
                                     @", MIN(tWE.Status) AS Status") +
                                     @" FROM " +
                                     @" (SELECT tWEDaten.* FROM ( " +
                                     @" $QUERY$" +
                                     @"   ) AS tWEDaten " +
                                     @" ) AS tWE" +
                                     (!mitPaletten ? "" : " WHERE tWE.Versandeinheit IS NOT NULL") +
                                     @" GROUP BY tWE.Mandant, tWE.Artikelnummer, tWE.AuspraegungID, tWE.Charge, tWE.WEArtikelnummer, tWE.WEAuspraegungID, tWE.WESeriennummer" +
                                     (!mitPaletten ? "" : @", tWE.Versandeinheit, tWE.Belegjahr, tWE.PalID, tWE.GUID");
                // CustomReplace receives the built query and the $QUERY$ marker, which the wrapper
                // text holds once, inside the derived table tWEDaten. The call's result becomes
                // strSql, and the ORDER BY added next is appended to that result.
                strSql = strSQLInner.CustomReplace(strSql, "$QUERY$");
            }

            // The sort is by WE article, WE variant, date, serial and WE serial. In detail mode
            // these names resolve against the first SELECT's aliases; in summary mode they resolve
            // against the outer SELECT, which defines every one of them.
            strSql += @"
ORDER BY WEArtikelnummer, WEAuspraegungID, Datum, Seriennummer, WESeriennummer";

            return strSql;
        }


        /// <summary>
        /// Builds the Out query text in the same step order as the In builder: manual SELECT,
        /// WHERE, clauseAnd, GROUP BY, optional feedback UNION, optional summary wrapper, and ORDER
        /// BY last. Unlike the In query, both branches also carry a Menge column for the
        /// Artikelnummer side next to WEMenge. The wrapper's grouping and the sort also differ.
        /// </summary>
        private static string GetRecordSourceChargenSerienNrWareneinsatzOut(bool mitPpsRueck, bool mitPaletten, int maxAnzahlRueckmeldungen, string clauseAnd, bool noDetails)
        {
            // Same const switch as in the In builder: while it stays false, the
            // ELBELORPpsSeriennummernZuordnung join below is never added.
            const bool mitKettenstuecklistenDaten = false;
            // Manual branch. It starts at dalnoViaWareneinsatz filtered on its WE columns and
            // joins the abaSeriennummernWareneinsatz records that point at those rows through
            // MachineIdCharge and WareneinsatzIdCharge. It then LEFT JOINs ELBELORChargen on the
            // WE article, variant and charge. Menge and WEMenge are fixed 0. The palette columns,
            // the Status CASE and the MIN wrapping follow the In builder, including the
            // 4096-character cut of Bemerkungen.
            string strSql = @"SELECT abaSeriennummernWareneinsatz.WareneinsatzID, abaSeriennummernWareneinsatz.MachineID AS MachineID, abaSeriennummernWareneinsatz.WareneinsatzIdCharge AS WareneinsatzIdCharge, abaSeriennummernWareneinsatz.MachineIdCharge AS MachineIdCharge, abaSeriennummernWareneinsatz.Mandant AS Mandant, abaSeriennummernWareneinsatz.Artikelnummer AS Artikelnummer, abaSeriennummernWareneinsatz.AuspraegungID AS AuspraegungID, MIN(ELBELORArtikel_1.Matchcode) AS Matchcode, dalnoViaWareneinsatz.Charge AS Charge, abaSeriennummernWareneinsatz.Seriennummer AS Seriennummer, 0 AS Menge, abaSeriennummernWareneinsatz.WEArtikelnummer AS WEArtikelnummer, abaSeriennummernWareneinsatz.WEAuspraegungID AS WEAuspraegungID, MIN (ELBELORArtikel_WE.Matchcode) AS WEMatchcode, dalnoViaWareneinsatz.WECharge AS WECharge, abaSeriennummernWareneinsatz.WESeriennummer AS WESeriennummer, 0 AS WEMenge" +
                @", MIN(CAST(abaSeriennummernWareneinsatz.Bemerkungen AS varchar(4096))) AS Bemerkungen" +
                @", MIN(abaSeriennummernWareneinsatz.Datum) AS Datum, MIN(abaSeriennummernWareneinsatz.FABelID) AS FABelID, MIN(abaSeriennummernWareneinsatz.Arbeitsplatznummer) AS Arbeitsplatznummer, MIN(abaSeriennummernWareneinsatz.StatusBearbeiter) AS StatusBearbeiter, MIN(abaSeriennummernWareneinsatz.StatusDatum) AS StatusDatum, MIN(abaSeriennummern_WE.abaFreigabeStatus) AS abaFreigabeStatus, 'abaSeriennummernWareneinsatz' AS Source, 'Manuell' AS Herkunft" +
                (!mitPaletten ? "" : @", MIN(abaSeriennummernWareneinsatzPal.Versandeinheit) AS Versandeinheit, MIN(abaSeriennummernWareneinsatzPal.Belegjahr) AS Belegjahr, MIN(abaPaletten.PalID) AS PalID, abaPaletten.GUID, MIN(abaPaletten.Herstellungsdatum) AS Herstellungsdatum, MIN(abaPaletten.LagerplatzID) AS LagerplatzID, MIN(abaPaletten.Freigabedatum) AS Freigabedatum, MIN(abaPaletten.FreigabeStatus) AS FreigabeStatus, MIN(abaPaletten.IstFreigegeben) AS IstFreigegeben, MIN(abaPaletten.IstInBestand) AS IstInBestand, MIN(abaPaletten.IstGeloescht) AS IstGeloescht, MIN(abaPalettenPos.Artikelnummer) AS PalPosArtikelnummer, MIN(abaPalettenPos.AuspraegungID) AS PalPosAuspraegungID, MIN(abaPalettenPos.Menge) AS PalPosMenge, MIN(abaPalettenPosSerienNr.Seriennummer) AS PalPosSnSeriennummer, MIN(abaPalettenPosSerienNr.Menge) AS MengeSeriennummer" +
                @", Status = Case MIN(abaPaletten.IstGeloescht) WHEN 0 THEN
                        CASE MIN(abaPaletten.Aktiv)
                        WHEN 0 THEN 'Inaktiv' ELSE '' END ELSE 'Gelöscht' END") +
                @"
 FROM dalnoViaWareneinsatz  WITH (ReadUncommitted)
INNER JOIN abaSeriennummernWareneinsatz WITH (ReadUncommitted) 
 ON (abaSeriennummernWareneinsatz.Mandant   = dalnoViaWareneinsatz.Mandant)
 AND (abaSeriennummernWareneinsatz.MachineIdCharge = dalnoViaWareneinsatz.MachineID)
 AND (abaSeriennummernWareneinsatz.WareneinsatzIdCharge = dalnoViaWareneinsatz.WareneinsatzID)" +
                (!mitPaletten ? "" : @" 
 LEFT JOIN abaSeriennummernWareneinsatzPal WITH (ReadUncommitted)
  ON abaSeriennummernWareneinsatzPal.Mandant = abaSeriennummernWareneinsatz.Mandant
  AND abaSeriennummernWareneinsatzPal.WareneinsatzID = abaSeriennummernWareneinsatz.WareneinsatzID
  AND abaSeriennummernWareneinsatzPal.MachineID = abaSeriennummernWareneinsatz.MachineID
 LEFT JOIN abaPaletten WITH (ReadUnCommitted)
  ON (abaPaletten.Mandant = abaSeriennummernWareneinsatz.Mandant)
  AND (abaPaletten.Versandeinheit = abaSeriennummernWareneinsatzPal.Versandeinheit)
  AND (abaPaletten.Belegjahr = abaSeriennummernWareneinsatzPal.Belegjahr)
 LEFT JOIN abaPalettenPos WITH (ReadUnCommitted)
   ON (abaPaletten.Mandant = abaPalettenPos.Mandant)
   AND (abaPaletten.Versandeinheit = abaPalettenPos.Versandeinheit)
   AND (abaPaletten.Belegjahr = abaPalettenPos.Belegjahr)
 LEFT JOIN abaPalettenPosSerienNr WITH (ReadUnCommitted)
   ON (abaPalettenPos.Mandant = abaPalettenPosSerienNr.Mandant)
   AND (abaPalettenPos.Versandeinheit = abaPalettenPosSerienNr.Versandeinheit)
   AND (abaPalettenPos.Belegjahr = abaPalettenPosSerienNr.Belegjahr)
   AND (abaPalettenPos.StID = abaPalettenPosSerienNr.StID)") +
                @"
 LEFT JOIN ELBELORChargen  WITH (ReadUncommitted)
  ON ELBELORChargen.Mandant = dalnoViaWareneinsatz.Mandant
  AND ELBELORChargen.Artikel = dalnoViaWareneinsatz.WEArtikelnummer
  AND ELBELORChargen.AuspraegungID = dalnoViaWareneinsatz.WEAuspraegungID
  AND ELBELORChargen.Charge = dalnoViaWareneinsatz.WECharge
 LEFT OUTER JOIN ELBELORArtikel ELBELORArtikel_1  WITH (ReadUncommitted)
  ON ELBELORArtikel_1.Mandant = dalnoViaWareneinsatz.Mandant
  AND ELBELORArtikel_1.Artikelnummer = dalnoViaWareneinsatz.Artikelnummer
 LEFT OUTER JOIN ELBELORArtikel ELBELORArtikel_WE  WITH (ReadUncommitted)
  ON ELBELORArtikel_WE.Mandant = dalnoViaWareneinsatz.Mandant
  AND ELBELORArtikel_WE.Artikelnummer = dalnoViaWareneinsatz.WEArtikelnummer" +
                @" 
 LEFT JOIN abaSeriennummern AS abaSeriennummern_WE  WITH (ReadUncommitted)
  ON (abaSeriennummernWareneinsatz.Mandant = abaSeriennummern_WE.Mandant)
  AND (abaSeriennummernWareneinsatz.Artikelnummer = abaSeriennummern_WE.Artikelnummer)
  AND (abaSeriennummernWareneinsatz.AuspraegungID = abaSeriennummern_WE.AuspraegungID)
  AND (abaSeriennummernWareneinsatz.Seriennummer = abaSeriennummern_WE.Seriennummer)" + @"
WHERE dalnoViaWareneinsatz.Mandant = @Mandant
 AND dalnoViaWareneinsatz.WEArtikelnummer = @Artikelnummer
 AND dalnoViaWareneinsatz.WEAuspraegungID = @AuspraegungID
 AND dalnoViaWareneinsatz.WECharge = @Charge";

            // Raw SQL filter appended unchanged. Here the alias ELBELORChargen refers to the
            // charge joined on the WE side.
            if (!String.IsNullOrWhiteSpace(clauseAnd)) strSql += " AND " + clauseAnd;

            // Same grouping keys as the In builder's manual branch, with the palette keys added
            // when mitPaletten is set, so each manual record yields one row per distinct palette
            // key set.
            strSql += @"
GROUP BY abaSeriennummernWareneinsatz.WareneinsatzID, abaSeriennummernWareneinsatz.MachineID ,abaSeriennummernWareneinsatz.WareneinsatzIdCharge, abaSeriennummernWareneinsatz.MachineIdCharge, abaSeriennummernWareneinsatz.Mandant, abaSeriennummernWareneinsatz.Artikelnummer, abaSeriennummernWareneinsatz.AuspraegungID, dalnoViaWareneinsatz.Charge, abaSeriennummernWareneinsatz.Seriennummer, abaSeriennummernWareneinsatz.WEArtikelnummer, abaSeriennummernWareneinsatz.WEAuspraegungID, dalnoViaWareneinsatz.WECharge, abaSeriennummernWareneinsatz.WESeriennummer"
                          + (!mitPaletten ? "" : @", abaSeriennummernWareneinsatzPal.Versandeinheit, abaSeriennummernWareneinsatzPal.Belegjahr, abaPaletten.PalID, abaPaletten.GUID");

            // The feedback SELECT must mirror the manual one column for column, including Menge at
            // position 11, because UNION pairs columns by position and keeps the first SELECT's
            // names. Its sixteenth column is aliased Seriennummer, yet under UNION it still
            // surfaces as WESeriennummer.
            if (mitPpsRueck) {
                strSql += @"
UNION";
                // Same TOP rule as in the In builder: it caps only this feedback SELECT, applies
                // only above zero, and without an ORDER BY the choice of kept rows is not fixed.
                if (maxAnzahlRueckmeldungen > 0) strSql += " SELECT  TOP " + maxAnzahlRueckmeldungen; else strSql += " SELECT";
                // This branch self-joins ELBELORPpsRueckmeldungen. The unaliased row is the
                // Produktiv feedback that must carry the queried article, variant and charge. The
                // _FM alias is each Verbrauchsbuchung feedback with the same BelID and supplies
                // the Artikelnummer side. The charge and serial tables of both sides are INNER
                // JOINs, so a feedback without a charge or serial row drops out. Menge and WEMenge
                // sum the Menge of ELBELORPpsRueckmeldungenChargen_FM and of
                // ELBELORPpsRueckmeldungenChargen over the joined rows of each group. Datum comes
                // from DatumZeitStart of the _FM row.
                strSql += @"
(-1) AS WareneinsatzID, NULL AS MachineID, (-1) AS WareneinsatzIdCharge, NULL AS MachineIdCharge, ELBELORPpsRueckmeldungen.Mandant AS Mandant, ELBELORPpsRueckmeldungen_FM.Artikelnummer AS Artikelnummer, ELBELORPpsRueckmeldungen_FM.AuspraegungID AS AuspraegungID, MIN(ELBELORArtikel_1.Matchcode) AS Matchcode, ELBELORPpsRueckmeldungenChargen_FM.Charge AS Charge, ELBELORPpsRueckmeldungenSerienNr_FM.Seriennummer AS Seriennummer, SUM(ELBELORPpsRueckmeldungenChargen_FM.Menge) AS Menge, ELBELORPpsRueckmeldungen.Artikelnummer AS WEArtikelnummer, ELBELORPpsRueckmeldungen.AuspraegungID AS WEAuspraegungID, MIN(ELBELORArtikel_WE.Matchcode) AS WEMatchcode, ELBELORPpsRueckmeldungenChargen.Charge AS WECharge, ELBELORPpsRueckmeldungenSerienNr.Seriennummer AS Seriennummer, SUM(ELBELORPpsRueckmeldungenChargen.Menge) AS WEMenge, MIN(CAST(ELBELORPpsRueckmeldungen.Meldung AS varchar(4096))) AS Bemerkungen" +
                @", MIN(ELBELORPpsRueckmeldungen_FM.DatumZeitStart) AS Datum, MIN(ELBELORPpsRueckmeldungen_FM.BelID) AS FABelID, MIN(ELBELORPpsRueckmeldungen_FM.Arbeitsplatznummer) AS Arbeitsplatznummer, NULL AS StatusBearbeiter, NULL AS StatusDatum, MIN(abaSeriennummern_WE.abaFreigabeStatus) AS abaFreigabeStatus" +
                @", 'ELBELORPpsRueckmeldungen' AS Source, 'Material' AS Herkunft" +
                (!mitPaletten ? "" : @", NULL AS Versandeinheit, NULL AS Belegjahr, NULL AS PalID, NULL AS GUID, NULL AS Herstellungsdatum, NULL AS LagerplatzID, NULL AS Freigabedatum, NULL AS FreigabeStatus, NULL AS IstFreigegeben, NULL AS IstInBestand, NULL AS IstGeloescht, NULL AS PalPosArtikelnummer, NULL AS PalPosAuspraegungID, NULL AS PalPosMenge, NULL AS PalPosSnSeriennummer, NULL AS MengeSeriennummer, NULL AS Status") +
                @"
 FROM ELBELORPpsRueckmeldungen  WITH (ReadUncommitted)
INNER JOIN ELBELORPpsRueckmeldungen ELBELORPpsRueckmeldungen_FM  WITH (ReadUncommitted) 
 ON ELBELORPpsRueckmeldungen.Mandant = ELBELORPpsRueckmeldungen_FM.Mandant
 AND ELBELORPpsRueckmeldungen.BelID = ELBELORPpsRueckmeldungen_FM.BelID
INNER JOIN ELBELORPpsRueckmeldungenChargen ELBELORPpsRueckmeldungenChargen_FM  WITH (ReadUncommitted) 
 ON ELBELORPpsRueckmeldungen_FM.Mandant = ELBELORPpsRueckmeldungenChargen_FM.Mandant
 AND ELBELORPpsRueckmeldungen_FM.RueckmeldungID = ELBELORPpsRueckmeldungenChargen_FM.RueckmeldungID
INNER JOIN ELBELORPpsRueckmeldungenSerienNr ELBELORPpsRueckmeldungenSerienNr_FM  WITH (ReadUncommitted) 
 ON ELBELORPpsRueckmeldungen_FM.Mandant = ELBELORPpsRueckmeldungenSerienNr_FM.Mandant
 AND ELBELORPpsRueckmeldungen_FM.RueckmeldungID = ELBELORPpsRueckmeldungenSerienNr_FM.RueckmeldungID
INNER JOIN ELBELORPpsRueckmeldungenChargen  WITH (ReadUncommitted) 
 ON ELBELORPpsRueckmeldungen.Mandant = ELBELORPpsRueckmeldungenChargen.Mandant
 AND ELBELORPpsRueckmeldungen.RueckmeldungID = ELBELORPpsRueckmeldungenChargen.RueckmeldungID
INNER JOIN ELBELORPpsRueckmeldungenSerienNr  WITH (ReadUncommitted) 
 ON ELBELORPpsRueckmeldungen.Mandant = ELBELORPpsRueckmeldungenSerienNr.Mandant
 AND ELBELORPpsRueckmeldungen.RueckmeldungID = ELBELORPpsRueckmeldungenSerienNr.RueckmeldungID
 LEFT OUTER JOIN ELBELORArtikel ELBELORArtikel_1  WITH (ReadUncommitted)
  ON ELBELORArtikel_1.Mandant = ELBELORPpsRueckmeldungen_FM.Mandant
  AND ELBELORArtikel_1.Artikelnummer = ELBELORPpsRueckmeldungen_FM.Artikelnummer
 LEFT OUTER JOIN ELBELORArtikel ELBELORArtikel_WE  WITH (ReadUncommitted)
  ON ELBELORArtikel_WE.Mandant = ELBELORPpsRueckmeldungen.Mandant
  AND ELBELORArtikel_WE.Artikelnummer = ELBELORPpsRueckmeldungen.Artikelnummer
 LEFT JOIN ELBELORChargen AS ELBELORChargen_WE  WITH (ReadUncommitted)
  ON (ELBELORPpsRueckmeldungen.Mandant = ELBELORChargen_WE.Mandant)
  AND (ELBELORPpsRueckmeldungen.Artikelnummer = ELBELORChargen_WE.Artikel)
  AND (ELBELORPpsRueckmeldungen.AuspraegungID = ELBELORChargen_WE.AuspraegungID)
  AND (ELBELORPpsRueckmeldungenChargen.Charge = ELBELORChargen_WE.Charge)" +
                @"
 LEFT JOIN abaSeriennummern AS abaSeriennummern_WE  WITH (ReadUncommitted)
  ON (ELBELORPpsRueckmeldungen.Mandant = abaSeriennummern_WE.Mandant)
  AND (ELBELORPpsRueckmeldungen.Artikelnummer = abaSeriennummern_WE.Artikelnummer)
  AND (ELBELORPpsRueckmeldungen.AuspraegungID = abaSeriennummern_WE.AuspraegungID)
  AND (ELBELORPpsRueckmeldungenSerienNr.Seriennummer = abaSeriennummern_WE.Seriennummer)" +

                (mitKettenstuecklistenDaten == false ? "" :
                 @" INNER JOIN ELBELORPpsSeriennummernZuordnung tsz WITH (ReadUncommitted) 
    ON tsz.Mandant = ELBELORPpsRueckmeldungenSerienNr.Mandant
    AND tsz.RueckmeldungID = ELBELORPpsRueckmeldungenSerienNr.RueckmeldungID
    AND tsz.SerienNrFather = ELBELORPpsRueckmeldungenSerienNr.Seriennummer
    AND tsz.ArtikelnummerChild = ELBELORPpsRueckmeldungen_FM.Artikelnummer
    AND tsz.AuspraegungIdChild = ELBELORPpsRueckmeldungen_FM.AuspraegungID
    AND CONVERT(varchar(50), tsz.SerienNrChild) = ELBELORPpsRueckmeldungenSerienNr_FM.Seriennummer
    AND tsz.BelIDFa = ELBELORPpsRueckmeldungen_FM.BelID") +
                @"
WHERE ELBELORPpsRueckmeldungen.Mandant = @Mandant"
                + @" AND ELBELORPpsRueckmeldungen_FM.Typ = " + RueckmeldungTypVerbrauchsbuchung + @" "
                + @" AND ELBELORPpsRueckmeldungen.Typ = " + RueckmeldungTypProduktiv + @" "
                + @" AND ELBELORPpsRueckmeldungen.Artikelnummer = @Artikelnummer
 AND ELBELORPpsRueckmeldungen.AuspraegungID = @AuspraegungID
 AND ELBELORPpsRueckmeldungenChargen.Charge = @Charge";

                // In this branch the filter goes into the feedback WHERE only after CustomReplace
                // has been given the texts "ELBELORChargen_WE." and "ELBELORChargen.". Here
                // ELBELORChargen is joined under the alias ELBELORChargen_WE.
                if (!String.IsNullOrWhiteSpace(clauseAnd)) {
                    strSql += " AND " + clauseAnd.CustomReplace("ELBELORChargen_WE.", "ELBELORChargen.");
                }

                // Groups by client, by the _FM article, variant, charge and serial, and by the
                // Produktiv row's article, variant, charge and serial. These are exactly the
                // non-aggregated columns of this SELECT list.
                strSql += @"
GROUP BY ELBELORPpsRueckmeldungen.Mandant, ELBELORPpsRueckmeldungen_FM.Artikelnummer, ELBELORPpsRueckmeldungen_FM.AuspraegungID, ELBELORPpsRueckmeldungenChargen_FM.Charge, ELBELORPpsRueckmeldungenSerienNr_FM.Seriennummer, ELBELORPpsRueckmeldungen.Artikelnummer, ELBELORPpsRueckmeldungen.AuspraegungID, ELBELORPpsRueckmeldungenChargen.Charge, ELBELORPpsRueckmeldungenSerienNr.Seriennummer";
            }

            // Summary mode works as in the In builder, with two differences in the outer SELECT.
            // Menge is summed alongside WEMenge. Seriennummer, WECharge and WESeriennummer are
            // grouping keys, so groups split further than in the In summary. With mitPaletten, the
            // same Versandeinheit filter drops every feedback row and every manual row without a
            // palette.
            if (noDetails) {
                // The outer column list may name only columns that the first SELECT of the detail
                // query defines, because the derived tables tWEDaten and tWE expose only those
                // names. The Out detail query has a Menge column and the In detail query does not,
                // so only this wrapper sums Menge.
                string strSQLInner = @" SELECT COUNT(1) AS AnzahlWE, MIN(tWE.Mandant) AS Mandant" +
                                     @", MIN(tWE.MachineID) AS MachineID, MIN(tWE.WareneinsatzID) AS WareneinsatzID, MIN(tWE.MachineIdCharge) AS MachineIdCharge, MIN(tWE.WareneinsatzIdCharge) AS WareneinsatzIdCharge" +
                                     @", MIN(tWE.Artikelnummer) AS Artikelnummer, MIN(tWE.AuspraegungID) AS AuspraegungID, MIN(tWE.Matchcode) AS Matchcode, MIN(tWE.Charge) AS Charge, MIN(tWE.Seriennummer) AS Seriennummer, SUM(tWE.Menge) AS Menge" +
                                     @", MIN(tWE.WEArtikelnummer) AS WEArtikelnummer, MIN(tWE.WEAuspraegungID) AS WEAuspraegungID, MIN(tWE.WEMatchcode) AS WEMatchcode, MIN(tWE.WECharge) AS WECharge, MIN(tWE.WESeriennummer) AS WESeriennummer, SUM(tWE.WEMenge) AS WEMenge" +
                                     @", MIN(tWE.Bemerkungen) AS Bemerkungen, MIN(tWE.Datum) AS Datum, MIN(tWE.FABelID) AS FABelID, MIN(tWE.Arbeitsplatznummer) AS Arbeitsplatznummer, MIN(tWE.StatusBearbeiter) AS StatusBearbeiter" +
                                     @", MIN(tWE.StatusDatum) AS StatusDatum, MIN(tWE.abaFreigabeStatus) AS abaFreigabeStatus, MIN(tWE.Source) AS Source, MIN(tWE.Herkunft) AS Herkunft" +
                                     (!mitPaletten ? "" : @", MIN(tWE.Versandeinheit) AS Versandeinheit, MIN(tWE.Belegjahr) AS Belegjahr, MIN(tWE.PalID) AS PalID, tWE.GUID, MIN(tWE.Herstellungsdatum) AS Herstellungsdatum, MIN(tWE.LagerplatzID) AS LagerplatzID, MIN(tWE.Freigabedatum) AS Freigabedatum, MIN(tWE.FreigabeStatus) AS FreigabeStatus" +
                                     @", MIN(tWE.IstFreigegeben) AS IstFreigegeben, MIN(tWE.IstInBestand) AS IstInBestand, MIN(tWE.IstGeloescht) AS IstGeloescht, MIN(tWE.PalPosArtikelnummer) AS PalPosArtikelnummer, MIN(tWE.PalPosAuspraegungID) AS PalPosAuspraegungID" +
                                     @", MIN(tWE.PalPosMenge) AS PalPosMenge, MIN(tWE.PalPosSnSeriennummer) AS PalPosSnSeriennummer, MIN(tWE.MengeSeriennummer) AS MengeSeriennummer" +
                                     @", MIN(tWE.Status) AS Status") +
                                     @" FROM " +
                                     @" (SELECT tWEDaten.* FROM ( " +
                                     @" $QUERY$" +
                                     @"   ) AS tWEDaten " +
                                     @" ) AS tWE" +
                                     (!mitPaletten ? "" : " WHERE tWE.Versandeinheit IS NOT NULL") +
                                     @" GROUP BY tWE.Mandant, tWE.Artikelnummer, tWE.AuspraegungID, tWE.Charge, tWE.Seriennummer, tWE.WEArtikelnummer, tWE.WEAuspraegungID" +
                                     @", tWE.WECharge, tWE.WESeriennummer" +
                                     (!mitPaletten ? "" : @", tWE.Versandeinheit, tWE.Belegjahr, tWE.PalID, tWE.GUID");
                // Same CustomReplace call as in the In builder, with the built query and the
                // $QUERY$ marker; the ORDER BY is appended to its result.
                strSql = strSQLInner.CustomReplace(strSql, "$QUERY$");
            }

            // The sort is by WE article, WE variant, date, WE charge and WE serial. Unlike the In
            // builder, WECharge takes the place of Seriennummer, and both names exist in the
            // detail and summary column lists.
            strSql += @"
ORDER BY WEArtikelnummer, WEAuspraegungID, Datum, WECharge, WESeriennummer";

            return strSql;
        }

        #endregion Charge
    }
}
