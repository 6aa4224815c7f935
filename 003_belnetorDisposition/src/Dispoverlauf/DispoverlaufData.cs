/*
 * Reads the planning timeline of one article variant through Dapper, always on the connection and
 * transaction the caller passes in. Get joins ELBELORDispoArtikel rows to their purchase, sales
 * and, when asked, production belege, and returns them as one list of DispoverlaufItem.
 * GetStartBestand returns a single stock row, and GetDispobestand returns one summary row per
 * delivery date. Every query filters by Mandant, Artikelnummer and AuspraegungID and applies the
 * same site rule. The fixed SortIndex values tell the row kinds apart: 0 for start stock, 1, 2 and
 * 3 for purchase, sales and production, and 999 for date summaries.
 */
using System;
using System.Collections.Generic;
using System.Data;
using Dapper;

namespace belnetor.Disposition.Dispoverlauf
{
    /// <summary>
    /// Reads the planning timeline of one article variant from ELBELORDispoArtikel; a Standort of
    /// 'ohne' means all sites, and belege without a site also count as 'ohne'.
    /// </summary>
    public static class DispoverlaufData
    {

        /// <summary>
        /// Runs the source queries one after another and appends their rows in the order purchase,
        /// sales, production, without sorting them. Each query gets a row offset of 0, so within
        /// each source list the Id values start again at 1 for every Liefertermin. Dapper buffers
        /// query results by default, so the whole list is in memory before the method returns.
        /// </summary>
        public static IEnumerable<DispoverlaufItem> Get(IDbConnection conn, IDbTransaction trans, 
            short manId, string artikelnummer, int auspraegungId, string standort, bool mitPps)
        {
            var list = new List<DispoverlaufItem>();
            list.AddRange(GetEinkauf(conn, trans, manId, artikelnummer, auspraegungId, standort, 0));
            list.AddRange(GetVerkauf(conn, trans, manId, artikelnummer, auspraegungId, standort, 0));
            // Production rows are read only when mitPps is true; otherwise the list holds purchase
            // and sales rows only.
            if (mitPps)
                list.AddRange(GetProduktion(conn, trans, manId, artikelnummer, auspraegungId, standort, 0));
            return list;
        }

        /// <summary>
        /// Sums Bestand over every stock row of the variant whose storage location passes the site
        /// filter. MIN wraps the article columns so they can stand next to SUM without a GROUP BY.
        /// Because the aggregate has no GROUP BY, the query yields exactly one row even for an
        /// unknown variant or a site with no stock. In that case Bestand and the MIN columns come
        /// back NULL, and the result is still an item rather than null.
        /// </summary>
        public static DispoverlaufItem GetStartBestand(IDbConnection conn, IDbTransaction trans, 
            short manId, string artikelnummer, int auspraegungId, string standort)
        {
            // Stock and storage locations come in through LEFT JOINs, so some rows get a NULL
            // USER_Standort and count as 'ohne'. This covers a variant without stock rows and a
            // stock row whose Lagerkennung has no ELBELORLagerorte entry. With a specific
            // @Standort such rows drop out; with 'ohne' they are kept.
            var query = @" SELECT 0 AS ID, NULL AS ParentId, 998 AS DispoType, 0 AS SortIndex, MIN(Basismengeneinheit) AS Basismengeneinheit, MIN(UmrechnungsfaktorLME) AS UmrechnungsfaktorLME, MIN(DezimalstellenBasis) AS DezimalstellenBasis, SUM(ELBELORLagerplatzbestaende.Bestand) AS Bestand 
                            FROM ELBELORArtikelVarianten
                                INNER JOIN ELBELORArtikel
                                    ON ELBELORArtikel.Mandant = ELBELORArtikelVarianten.Mandant
                                    AND ELBELORArtikel.Artikelnummer = ELBELORArtikelVarianten.Artikelnummer
                                LEFT JOIN ELBELORLagerplatzbestaende
                                    ON ELBELORLagerplatzbestaende.Mandant = ELBELORArtikelVarianten.Mandant
                                    AND ELBELORLagerplatzbestaende.Artikelnummer = ELBELORArtikelVarianten.Artikelnummer
                                    AND ELBELORLagerplatzbestaende.AuspraegungID = ELBELORArtikelVarianten.AuspraegungID
                                LEFT JOIN ELBELORLagerorte ON ELBELORLagerorte.Mandant = ELBELORLagerplatzbestaende.Mandant
                                    AND ELBELORLagerorte.Lagerkennung = ELBELORLagerplatzbestaende.Lagerkennung
                            WHERE ELBELORArtikelVarianten.Mandant = @Mandant
                                AND ELBELORArtikelVarianten.Artikelnummer = @Artikelnummer
                                AND ELBELORArtikelVarianten.AuspraegungID = @AuspraegungID
                                AND ISNULL(ELBELORLagerorte.USER_Standort, 'ohne') = CASE WHEN @Standort = 'ohne' THEN ISNULL(ELBELORLagerorte.USER_Standort, 'ohne') ELSE @Standort END";
            var param = new
            {
                Mandant = manId,
                Artikelnummer = artikelnummer,
                AuspraegungId = auspraegungId,
                Standort = standort
            };

            // The single aggregate row is taken as is, with ID 0 and DispoType 998 set as
            // constants in the SELECT.
            return conn.QueryFirstOrDefault<DispoverlaufItem>(query, param, trans);
        }

        /// <summary>
        /// Builds one summary row per Liefertermin found in any ELBELORDispoArtikel row of the
        /// variant. The outer query does not filter by site, but each column is a correlated
        /// subquery that sums Menge for that date only over belege that pass the site filter. A
        /// subquery with no matching rows yields NULL. A date whose movements all lie at other
        /// sites therefore still appears, with NULL columns. The rownumber argument is added to
        /// each Id.
        /// </summary>
        public static IEnumerable<DispoverlaufItem> GetDispobestand(IDbConnection conn, IDbTransaction trans, 
            short manId, string artikelnummer, int auspraegungId, string standort, int rownumber, bool mitPps)
        {
            // The CTE maps every beleg position to its DispoType and site, so each ELBELORDispoArtikel
            // row can be filtered by site by joining on Mandant, BelPosID and Type.
            var query = @"WITH belege AS (SELECT 0 AS DispoType, ISNULL(KHKVKBelege.USER_Standort, 'ohne') AS Standort, KHKVKBelege.Mandant, KHKVKBelege.BelID, BelPosID
                          FROM KHKVKBelege INNER JOIN KHKVKBelegePositionen ON KHKVKBelegePositionen.Mandant = KHKVKBelege.Mandant AND KHKVKBelegePositionen.BelID = KHKVKBelege.BelID
                          UNION SELECT 1 AS DispoType, ISNULL(KHKEKBelege.USER_Standort, 'ohne') AS Standort, KHKEKBelege.Mandant, KHKEKBelege.BelID, BelPosID
                          FROM KHKEKBelege INNER JOIN KHKEKBelegePositionen ON KHKEKBelegePositionen.Mandant = KHKEKBelege.Mandant AND KHKEKBelegePositionen.BelID = KHKEKBelege.BelID
                          UNION SELECT 70 AS DispoType, ISNULL(ELBELORPpsFaBelege.USER_Standort, 'ohne') AS Standort, ELBELORPpsFaBelege.Mandant, ELBELORPpsFaBelege.BelID, ELBELORPpsFaBelege.BelID AS BelPosID FROM ELBELORPpsFaBelege
                          UNION SELECT 80 AS DispoType, ISNULL(ELBELORPpsFaBelege.USER_Standort, 'ohne') AS Standort, ELBELORPpsFaBelege.Mandant, ELBELORPpsFaBelege.BelID, ELBELORPpsFaBelege.BelID AS BelPosID FROM ELBELORPpsFaBelege
                          UNION SELECT 81 AS DispoType, ISNULL(ELBELORPpsFaBelege.USER_Standort, 'ohne') AS Standort, ELBELORPpsFaBelege.Mandant, ELBELORPpsFaBelege.BelID, ELBELORPpsFaBelege.BelID AS BelPosID FROM ELBELORPpsFaBelege
                          UNION SELECT 90 AS DispoType, ISNULL(ELBELORPpsFaBelege.USER_Standort, 'ohne') AS Standort, ELBELORPpsFaBelege.Mandant, ELBELORPpsFaBelege.BelID, ELBELORPpsFaBelege.BelID AS BelPosID FROM ELBELORPpsFaBelege)";
            // Einkauf sums Type 1, Verkauf sums Type 0 and Produktion sums the PPS types 70, 80,
            // 81 and 90. Bestand sums Types 0 and 1 plus the PPS types under the same @mitPps
            // condition as Produktion. So Bestand is the per-date total of the other three, not a
            // running total. For example, Menge 10 of Type 1 and -4 of Type 0 on one date give
            // Einkauf 10, Verkauf -4 and Bestand 6.
            query += " select Distinct @Rownumber + ROW_NUMBER() OVER(PARTITION BY Liefertermin ORDER BY Liefertermin ASC) AS ID, @Mandant as ManId, @Artikelnummer AS Artikelnummer, @AuspraegungId AS AuspraegungId, Liefertermin AS Termin, 999 AS DispoType, 999 AS SortIndex,"
                + "(SELECT SUM(d.Menge)"
                + "    FROM ELBELORDispoArtikel d"
                + "  INNER JOIN belege ON Belege.Mandant = d.Mandant AND Belege.BelPosID = d.BelPosID AND Belege.DispoType = d.Type AND Belege.Standort = CASE WHEN @Standort = 'ohne' THEN Belege.Standort ELSE @Standort END"
                + "   WHERE d.Mandant = v.Mandant"
                + "        AND d.Artikelnummer = v.Artikelnummer"
                + "        AND d.AuspraegungID = v.AuspraegungId"
                + "        AND d.Liefertermin = v.Liefertermin"
                + "        AND d.Type = 1"
                + "    group by d.Mandant, d.Artikelnummer, d.AuspraegungID, d.Liefertermin) AS Einkauf," +
                    "(SELECT SUM(d.Menge)"
                + "    FROM ELBELORDispoArtikel d"
                + "    INNER JOIN belege ON Belege.Mandant = d.Mandant AND Belege.BelPosID = d.BelPosID AND Belege.DispoType = d.Type AND Belege.Standort = CASE WHEN @Standort = 'ohne' THEN Belege.Standort ELSE @Standort END"
                + "   WHERE d.Mandant = v.Mandant"
                + "        AND d.Artikelnummer = v.Artikelnummer"
                + "        AND d.AuspraegungID = v.AuspraegungId"
                + "        AND d.Liefertermin = v.Liefertermin"
                + "        AND d.Type = 0"
                + "    group by d.Mandant, d.Artikelnummer, d.AuspraegungID, d.Liefertermin) AS Verkauf," +
                    "(SELECT SUM(d.Menge)"
                + "    FROM ELBELORDispoArtikel d"
                + "    INNER JOIN belege ON Belege.Mandant = d.Mandant AND Belege.BelPosID = d.BelPosID AND Belege.DispoType = d.Type AND Belege.Standort = CASE WHEN @Standort = 'ohne' THEN Belege.Standort ELSE @Standort END"
                + "   WHERE d.Mandant = v.Mandant"
                + "        AND d.Artikelnummer = v.Artikelnummer"
                + "        AND d.AuspraegungID = v.AuspraegungId"
                + "        AND d.Liefertermin = v.Liefertermin"
                + "        AND d.Type IN(70, 80, 81, 90)"
                + "        AND @mitPps = -1"
                + "    group by d.Mandant, d.Artikelnummer, d.AuspraegungID, d.Liefertermin) AS Produktion,"
                + "(SELECT SUM(d.Menge)"
                + "    FROM ELBELORDispoArtikel d"
                + "    INNER JOIN belege ON Belege.Mandant = d.Mandant AND Belege.BelPosID = d.BelPosID AND Belege.DispoType = d.Type AND Belege.Standort = CASE WHEN @Standort = 'ohne' THEN Belege.Standort ELSE @Standort END"
                + "   WHERE d.Mandant = v.Mandant"
                + "        AND d.Artikelnummer = v.Artikelnummer"
                + "        AND d.AuspraegungID = v.AuspraegungId"
                + "        AND d.Liefertermin = v.Liefertermin"
                + "        AND (d.Type IN(0, 1) OR(d.Type IN(70, 80, 81, 90) AND @mitPps = -1))"
                + "    group by d.Mandant, d.Artikelnummer, d.AuspraegungID, d.Liefertermin) AS Bestand"
                + " FROM ELBELORDispoArtikel v"
                + " WHERE v.Mandant = @Mandant AND v.Artikelnummer = @Artikelnummer AND v.AuspraegungID = @AuspraegungId"
                + " GROUP BY v.Mandant, v.Artikelnummer, v.AuspraegungID, v.Liefertermin";
            var param = new
            {
                Mandant = manId,
                Artikelnummer = artikelnummer,
                AuspraegungId = auspraegungId,
                Standort = standort,
                Rownumber = rownumber,
                MitPps = mitPps
            };
            return conn.Query<DispoverlaufItem>(query, param, trans);
        }

        /// <summary>
        /// Lists each purchase planning row (Type 1) with its position, beleg, account and process
        /// data, one result row per joined row because nothing is grouped. Every join is INNER. A
        /// row appears only if its position, its beleg, an ELBELORKontokorrent entry for
        /// A0Empfaenger and a KHKEKBelegeVorgaenge entry all exist. The beleg's Belegkennzeichen
        /// must also belong to a KHKEKBelegarten row with GGBestellt and Disposition both -1.
        /// </summary>
        private static IEnumerable<DispoverlaufItem> GetEinkauf(IDbConnection conn, IDbTransaction trans, 
            short manId, string artikelnummer, int auspraegungId, string standort, int rownumber)
        {
            // The WITH(ReadUncommitted) hints let these tables be read including other
            // transactions' uncommitted changes; ELBELORArtikel is joined without the hint. Termin
            // comes from the position's Liefertermin. Woche joins the first four and last two
            // characters of Lieferwoche with '/', so a value 'AAAABB' becomes 'AAAA/BB'.
            var query = "SELECT @Rownumber + ROW_NUMBER() OVER(PARTITION BY POS.Liefertermin ORDER BY POS.Liefertermin ASC) AS Id, 1 AS SortIndex"
            + "    , 4100 AS Erfassungsart, @Mandant AS ManId, @Artikelnummer AS Artikelnummer, @AuspraegungId AS AuspraegungId"
            + "   , POS.Liefertermin AS Termin, Left(ELBELORDispoArtikel.Lieferwoche, 4) + '/' + Right(ELBELORDispoArtikel.Lieferwoche, 2) AS Woche"
            + "   , BEL.Belegjahr AS Jahr, BEL.BelID AS BelegHandle, BEL.Belegnummer, BEL.Belegkennzeichen"
            + "	, ELBELORArtikel.Basismengeneinheit, ELBELORArtikel.DezimalstellenBasis"
            + "   , ELBELORDispoArtikel.Type AS DispoType"
            + "	, ELBELORDispoArtikel.Menge AS Menge"
            + "	, KHKEKBelegeVorgaenge.VorID, ELBELORDispoArtikel.VorPosID"
            + "   , BEL.A0Empfaenger AS Kto, ELBELORKontokorrent.Matchcode AS KtoMatchcode"
            + "   , ISNULL(BEL.USER_Standort, 'ohne') AS Standort"
            + " FROM ELBELORDispoArtikel AS ELBELORDispoArtikel WITH(ReadUncommitted)"
            + "    INNER JOIN KHKEKBelegePositionen AS POS WITH(ReadUncommitted) ON(ELBELORDispoArtikel.VorPosID = POS.VorPosID AND ELBELORDispoArtikel.Mandant = POS.Mandant)"
            + "    INNER JOIN KHKEKBelege AS BEL WITH(ReadUncommitted)  ON(POS.BelID = BEL.BelID AND POS.Mandant = BEL.Mandant)"
            + "    INNER JOIN ELBELORKontokorrent WITH(ReadUncommitted) ON(BEL.A0Empfaenger = ELBELORKontokorrent.Kto AND BEL.Mandant = ELBELORKontokorrent.Mandant)"
            + "    INNER JOIN KHKEKBelegeVorgaenge WITH(ReadUncommitted) ON(BEL.BelID = KHKEKBelegeVorgaenge.BelID AND BEL.Mandant = KHKEKBelegeVorgaenge.Mandant)"
            + "    INNER JOIN ELBELORArtikel ON ELBELORArtikel.Mandant = ELBELORDispoArtikel.Mandant AND ELBELORArtikel.Artikelnummer = ELBELORDispoArtikel.Artikelnummer"
            + "  WHERE ELBELORDispoArtikel.Mandant = @Mandant"
            + "    AND ELBELORDispoArtikel.Artikelnummer = @Artikelnummer"
            + "    AND ELBELORDispoArtikel.AuspraegungID = @AuspraegungId"
            + "    AND ISNULL(BEL.USER_Standort, 'ohne') = CASE WHEN @Standort = 'ohne' THEN ISNULL(BEL.USER_Standort, 'ohne') ELSE @Standort END "
            + "    AND ELBELORDispoArtikel.Type = 1"
            + "    AND BEL.Belegkennzeichen IN(SELECT Kennzeichen FROM KHKEKBelegarten WHERE GGBestellt = -1 AND Disposition = -1) ORDER BY ELBELORDispoArtikel.LieferWoche, ELBELORDispoArtikel.VorPosID, POS.LieferWoche, BEL.Belegjahr, BEL.Belegnummer, BEL.BelID, POS.Position";
            var param = new
            {
                Mandant = manId,
                Artikelnummer = artikelnummer,
                AuspraegungId = auspraegungId,
                Standort = standort,
                Rownumber = rownumber
            };
            return conn.Query<DispoverlaufItem>(query, param, trans);
        }

        /// <summary>
        /// Has the same shape as GetEinkauf but reads sales belege from the KHKVK tables, with Type
        /// 0 and KHKVKBelegarten under the same flags. Unlike GetEinkauf it groups and sums Menge.
        /// ELBELORDispoArtikel rows that agree on every GROUP BY column merge into one row, so two
        /// rows of 3 and 5 for one position and date give Menge 8. The GROUP BY also lists
        /// A0Matchcode and A0Einmalkunde, which are not selected but still split groups.
        /// </summary>
        private static IEnumerable<DispoverlaufItem> GetVerkauf(IDbConnection conn, IDbTransaction trans, 
            short manId, string artikelnummer, int auspraegungId, string standort, int rownumber)

        {
            // Vorgang, account and article columns must all appear in the GROUP BY because they
            // are selected beside SUM.
            var query = " SELECT @Rownumber + ROW_NUMBER() OVER(PARTITION BY POS.Liefertermin ORDER BY POS.Liefertermin ASC) AS Id, 2 AS SortIndex" 
            + "   , 4000 AS Erfassungsart, @Mandant AS ManId, @Artikelnummer AS Artikelnummer, @AuspraegungId AS AuspraegungId" 
            + "   , POS.Liefertermin AS Termin, Left(ELBELORDispoArtikel.Lieferwoche, 4) + '/' + Right(ELBELORDispoArtikel.Lieferwoche, 2) AS Woche" 
            + "   , BEL.Belegjahr AS Jahr, BEL.BelID AS BelegHandle, BEL.Belegnummer, BEL.Belegkennzeichen"
            + "	, ELBELORArtikel.Basismengeneinheit, ELBELORArtikel.DezimalstellenBasis"
            + "   , ELBELORDispoArtikel.Type AS DispoType"
            + "	, SUM(ELBELORDispoArtikel.menge) AS Menge"
            + "   , KHKVKBelegeVorgaenge.VorID, ELBELORDispoArtikel.VorPosID"
            + "   , BEL.A0Empfaenger AS Kto, ELBELORKontokorrent.Matchcode AS KtoMatchcode"
            + "   , ISNULL(BEL.USER_Standort, 'ohne') AS Standort"
            + " FROM ELBELORDispoArtikel AS ELBELORDispoArtikel WITH(ReadUncommitted)"
            + "   INNER JOIN KHKVKBelegePositionen AS POS WITH(ReadUncommitted) ON(ELBELORDispoArtikel.VorPosID = POS.VorPosID AND ELBELORDispoArtikel.Mandant = POS.Mandant)"
            + "   INNER JOIN KHKVKBelege AS BEL WITH(ReadUncommitted)  ON(POS.BelID = BEL.BelID AND POS.Mandant = BEL.Mandant)"
            + "   INNER JOIN ELBELORKontokorrent WITH(ReadUncommitted) ON(BEL.A0Empfaenger = ELBELORKontokorrent.Kto AND BEL.Mandant = ELBELORKontokorrent.Mandant)"
            + "   INNER JOIN KHKVKBelegeVorgaenge WITH(ReadUncommitted) ON(BEL.BelID = KHKVKBelegeVorgaenge.BelID AND BEL.Mandant = KHKVKBelegeVorgaenge.Mandant)    "
            + "   INNER JOIN ELBELORArtikel ON ELBELORArtikel.Mandant = ELBELORDispoArtikel.Mandant AND ELBELORArtikel.Artikelnummer = ELBELORDispoArtikel.Artikelnummer"
            + " WHERE ELBELORDispoArtikel.Mandant = @Mandant"
            + "    AND ELBELORDispoArtikel.Artikelnummer = @Artikelnummer"
            + "    AND ELBELORDispoArtikel.AuspraegungID = @AuspraegungId"
            + "	 and ISNULL(BEL.USER_Standort, 'ohne') = CASE WHEN @Standort = 'ohne' THEN ISNULL(BEL.USER_Standort, 'ohne') ELSE @Standort END "
            + "    AND ELBELORDispoArtikel.Type = 0"
            + "    AND BEL.Belegkennzeichen IN(SELECT Kennzeichen FROM KHKVKBelegarten WHERE GGBestellt = -1 AND Disposition = -1) "
            + " GROUP BY ELBELORDispoArtikel.LieferWoche, ELBELORDispoArtikel.vorposid, POS.LieferWoche, POS.Liefertermin, POS.position, BEL.belegjahr, BEL.belegnummer, BEL.belid,BEL.belegkennzeichen, "
            + "     khkvkbelegevorgaenge.vorid, ELBELORKontokorrent.Matchcode, BEL.a0matchcode, BEL.a0empfaenger, BEL.a0einmalkunde, ELBELORArtikel.DezimalstellenBasis, ELBELORArtikel.Basismengeneinheit, ELBELORDispoArtikel.Type, BEL.USER_Standort "
            + "ORDER BY ELBELORDispoArtikel.LieferWoche, ELBELORDispoArtikel.VorPosID, POS.Liefertermin, POS.LieferWoche, BEL.Belegjahr, BEL.Belegnummer, BEL.BelID, POS.Position";
            var param = new
            {
                Mandant = manId,
                Artikelnummer = artikelnummer,
                AuspraegungId = auspraegungId,
                Standort = standort,
                Rownumber = rownumber
            };
            return conn.Query<DispoverlaufItem>(query, param, trans);
        }

        /// <summary>
        /// Lists production planning rows of the PPS types 70, 80, 81 and 90, each tied to its
        /// ELBELORPpsFaBelege entry through BelPosID = BelID. Rows are grouped per BelPosID,
        /// Liefertermin, Lieferwoche, Type, Belegjahr and site, with Menge summed. Belegnummer is
        /// taken as MIN because it is not grouped. Belegkennzeichen is the fixed 'FA', and VorID,
        /// VorPosID, Kto and KtoMatchcode are NULL, which keeps the column list in line with
        /// GetEinkauf and GetVerkauf. Termin here is ELBELORDispoArtikel.Liefertermin, and
        /// BegHandle is the BelPosID.
        /// </summary>
        private static IEnumerable<DispoverlaufItem> GetProduktion(IDbConnection conn, IDbTransaction trans, 
            short manId, string artikelnummer, int auspraegungId, string standort, int rownumber)
        {
            var query = "select @Rownumber + ROW_NUMBER() OVER(PARTITION BY ELBELORDispoArtikel.Liefertermin ORDER BY ELBELORDispoArtikel.Liefertermin ASC) AS Id, 3 AS SortIndex"
            + "    , 7 AS Erfassungsart, @Mandant AS ManId, @Artikelnummer AS Artikelnummer, @AuspraegungId AS AuspraegungId"
            + "    , ELBELORDispoArtikel.Liefertermin AS Termin, Left(ELBELORDispoArtikel.Lieferwoche, 4) + '/' + Right(ELBELORDispoArtikel.Lieferwoche, 2) AS Woche"
            + "   , ELBELORPpsFaBelege.Belegjahr AS Jahr, ELBELORDispoArtikel.BelPosID AS BelegHandle, MIN(ELBELORPpsFaBelege.Belegnummer) AS Belegnummer, 'FA' AS Belegkennzeichen"
            + "   , ELBELORArtikel.Basismengeneinheit, ELBELORArtikel.DezimalstellenBasis"
            + "   , ELBELORDispoArtikel.Type AS DispoType, Sum(ELBELORDispoArtikel.Menge) AS Menge, NULL AS VorID, NULL AS VorPosID"
            + ", NULL Kto, NULL AS KtoMatchcode"
            + "   , ISNULL(ELBELORPpsFaBelege.USER_Standort,'ohne') as Standort"
            + " FROM ELBELORDispoArtikel"
            + "   INNER JOIN ELBELORPpsFaBelege ON ELBELORDispoArtikel.Mandant = ELBELORPpsFaBelege.Mandant AND ELBELORDispoArtikel.BelPosId = ELBELORPpsFaBelege.BelID"
            + "   INNER JOIN ELBELORArtikel ON ELBELORDispoArtikel.Artikelnummer = ELBELORArtikel.Artikelnummer AND ELBELORDispoArtikel.Mandant = ELBELORArtikel.Mandant"
            + " WHERE(ELBELORDispoArtikel.Type = 70 OR ELBELORDispoArtikel.Type = 80 OR ELBELORDispoArtikel.Type = 90 OR ELBELORDispoArtikel.Type = 81)"
            + "   AND ELBELORDispoArtikel.Mandant = @Mandant"
            + "    AND ELBELORDispoArtikel.Artikelnummer = @Artikelnummer  "
            + "     AND ELBELORDispoArtikel.AuspraegungID = @AuspraegungID"
            + "   and ISNULL(ELBELORPpsFaBelege.USER_Standort, 'ohne') = CASE WHEN @Standort = 'ohne' THEN ISNULL(ELBELORPpsFaBelege.USER_Standort, 'ohne') ELSE @Standort END"
            + " group by ELBELORPpsFaBelege.Belegjahr,ELBELORDispoArtikel.Liefertermin,ELBELORDispoArtikel.Lieferwoche,ELBELORDispoArtikel.BelPosID,ELBELORDispoArtikel.Type, ELBELORArtikel.DezimalstellenBasis, ELBELORArtikel.Basismengeneinheit,ELBELORPpsFaBelege.USER_Standort order by Liefertermin, BelPosID, ELBELORDispoArtikel.Type";
            var param = new
            {
                Mandant = manId,
                Artikelnummer = artikelnummer,
                AuspraegungId = auspraegungId,
                Standort = standort,
                Rownumber = rownumber
            };
            return conn.Query<DispoverlaufItem>(query, param, trans);
        }
    }
}
