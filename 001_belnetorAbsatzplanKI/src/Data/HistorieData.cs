/*
 * Builds and runs four SQL Server queries that turn past sales-document positions or stock
 * postings into quantity histories per article and variant, bucketed by calendar month or by
 * Monday-based week. Each public method starts from a fixed SELECT text and adds an inner join to
 * tabaAbsatzplanungKIExport in Auswahl mode. It then appends a WHERE on the mandant, the matching
 * private filter helper and its own conditions, logs the text, and runs it through
 * QueryWithUserFields with one anonymous parameter object. The helpers' fragments start with AND,
 * so they must be appended after the WHERE keyword.
 */
using System.Collections.Generic;
using System.Data;

using belnetor.AbsatzplanKI.Entities;
using belnetor.Sage100.Integration.Logging;
using belnetor.Shared.Data;

namespace belnetor.AbsatzplanKI.Data
{
    /// <summary>
    /// Holds no state; every method receives its connection, transaction and filter values from the
    /// caller, so concurrent calls share nothing inside this class.
    /// </summary>
    public static class HistorieData
    {
        #region Methods (6)

        /// <summary>
        /// Returns sold quantities from sales document positions, summed per article, variant and
        /// delivery month. A position counts only if its document type has StatistikWirkungUmsatz
        /// equal to 1, its quantity is positive and its delivery date is not after today.
        /// umsatzExportModus can further narrow the rows by the USER_Aktion flag. No matching rows
        /// yield an empty result, and a null filter fails as soon as the filter clause or the
        /// parameter object reads its fields.
        /// </summary>
        public static IEnumerable<HistorieItem> GetVKUmsatzMonat(IDbConnection conn, IDbTransaction trans, short manId, FilterItem filter, abaEnum.AbsatzplanExportFilterModus exportFilterMode, abaEnum.AbsatzplanUmsatzExportModus umsatzExportModus, int connId)
        {
            // Artikelnummer comes back with each underscore replaced by '@#@', and Matchcode and
            // AuspraegungText with semicolons turned into commas, so readers of HistorieItem get
            // the altered strings. AuspraegungText is null when the LEFT JOIN finds no display
            // text. Because the WHERE keeps only StatistikWirkungUmsatz = 1, the SUM product
            // equals plain MengeBasis. Monat is the last eight characters of style 106 (dd mon
            // yyyy), so 15 Mar 2024 gives 'Mar 2024'. READUNCOMMITTED takes no shared locks and
            // can return rows not yet committed.
            string sqltext = "SELECT ROW_NUMBER() OVER(ORDER BY KHKVKBelegePositionen.Artikelnummer, KHKVKBelegePositionen.AuspraegungID ASC) AS ID \r\n" +
                        ", REPLACE(KHKVKBelegePositionen.Artikelnummer, '_', '@#@') AS Artikelnummer \r\n" +
                        ", KHKVKBelegePositionen.AuspraegungID AS AuspraegungID \r\n" +
                        ", REPLACE(MIN(ELBELORArtikel.Matchcode), ';', ',') AS Matchcode \r\n" +
                        ", REPLACE(MIN(ELBELORVariantenAnzeigeTexte.AuspraegungText), ';', ',') AS AuspraegungText \r\n" +
                        ", MIN(KHKVKBelegePositionen.Hauptartikelgruppe) AS Hauptartikelgruppe \r\n" +
                        ", MIN(KHKVKBelegePositionen.Vaterartikelgruppe) AS Vaterartikelgruppe \r\n" +
                        ", MIN(KHKVKBelegePositionen.Artikelgruppe) AS Artikelgruppe \r\n" +
                        ", MIN(ELBELORArtikelgruppen.Bezeichnung) AS Bezeichnung \r\n" +
                        ", SUM(KHKVKBelegePositionen.MengeBasis * KHKVKBelegarten.StatistikWirkungUmsatz * 1) AS MengeBasis \r\n" +
                        ", MIN(ELBELORArtikel.Lagerfuehrung) AS Lagerfuehrung \r\n" +
                        ", CONVERT(DATE, DATEADD(month, DATEDIFF(month, 0, MIN(KHKVKBelegePositionen.Liefertermin)), 0), 104) AS Datum \r\n" +
                        ", RIGHT(CONVERT(varchar(MAX), KHKVKBelegePositionen.Liefertermin, 106), 8) AS Monat \r\n" +
                        ", MIN(ELBELORArtikel.Aktiv) AS Aktiv \r\n" +
                        "FROM KHKVKBelegePositionen WITH (READUNCOMMITTED) \r\n" +
                        "INNER JOIN ELBELORArtikel WITH (READUNCOMMITTED) ON KHKVKBelegePositionen.Artikelnummer = ELBELORArtikel.Artikelnummer \r\n" +
                        "  AND KHKVKBelegePositionen.Mandant = ELBELORArtikel.Mandant \r\n" +
                        "INNER JOIN ELBELORArtikelgruppen WITH (READUNCOMMITTED) ON ELBELORArtikel.Hauptartikelgruppe = ELBELORArtikelgruppen.Hauptartikelgruppe \r\n" +
                        "  AND ELBELORArtikel.Vaterartikelgruppe = ELBELORArtikelgruppen.VaterArtikelgruppe \r\n" +
                        "  AND ELBELORArtikel.Artikelgruppe = ELBELORArtikelgruppen.Artikelgruppe \r\n" +
                        "  AND ELBELORArtikel.Mandant = ELBELORArtikelgruppen.Mandant \r\n" +
                        "INNER JOIN KHKVKBelege WITH (READUNCOMMITTED) ON KHKVKBelegePositionen.BelID = KHKVKBelege.BelID \r\n" +
                        "  AND KHKVKBelegePositionen.Mandant = KHKVKBelege.Mandant \r\n" +
                        "INNER JOIN KHKVKBelegarten WITH (READUNCOMMITTED) ON KHKVKBelege.Belegkennzeichen = KHKVKBelegarten.Kennzeichen \r\n" +
                        "LEFT OUTER JOIN ELBELORVariantenAnzeigeTexte WITH (READUNCOMMITTED) ON KHKVKBelegePositionen.AuspraegungID = ELBELORVariantenAnzeigeTexte.AuspraegungID \r\n" +
                        "  AND KHKVKBelegePositionen.Mandant = ELBELORVariantenAnzeigeTexte.Mandant";

            // The join must be added before the WHERE text, because in Auswahl mode
            // GetVKFilterClause refers to tabaAbsatzplanungKIExport.ConnId; in every other mode
            // the helper adds no reference to that table.
            if (exportFilterMode == abaEnum.AbsatzplanExportFilterModus.Auswahl)
                sqltext += " INNER JOIN tabaAbsatzplanungKIExport WITH (READUNCOMMITTED) ON tabaAbsatzplanungKIExport.Mandant = KHKVKBelegePositionen.Mandant \r\n" +
                           "   AND tabaAbsatzplanungKIExport.Artikelnummer = KHKVKBelegePositionen.Artikelnummer \r\n" +
                           "   AND tabaAbsatzplanungKIExport.AuspraegungID = KHKVKBelegePositionen.AuspraegungID";

            // Every fragment appended after this starts with whitespace and AND, so the WHERE must
            // come first; @Mandant binds to manId from the parameter object.
            sqltext += " WHERE KHKVKBelegePositionen.Mandant = @Mandant";

            // Order among the AND terms does not change the result; they only need to follow the
            // WHERE keyword.
            sqltext += GetVKFilterClause(filter, exportFilterMode);

            sqltext += "   AND KHKVKBelegarten.StatistikWirkungUmsatz = 1 ";

            // Only the three listed modes are handled: Gesamt adds nothing, and any other value
            // also leaves the rows unrestricted by USER_Aktion.
            switch (umsatzExportModus)
            {
                case abaEnum.AbsatzplanUmsatzExportModus.VKUmsatzGesamt:
                    break;
                case abaEnum.AbsatzplanUmsatzExportModus.VKUmsatzNurAktion:
                    sqltext += "   AND KHKVKBelegePositionen.USER_Aktion = -1";
                    break;
                case abaEnum.AbsatzplanUmsatzExportModus.VKUmsatzOhneAktion:
                    // ISNULL makes positions without a USER_Aktion value count as unflagged, so
                    // they are kept here instead of being dropped by the comparison with NULL.
                    sqltext += "   AND ISNULL(KHKVKBelegePositionen.USER_Aktion,0) = 0";
                    break;
            }

            // Today's deliveries are still included, because a date cast to DATE is midnight and
            // earlier than GETDATE() except at exactly midnight; tomorrow's are excluded. Grouping
            // on the month-start date and the Monat text gives one row per article, variant and
            // month. For example, deliveries on 3 and 28 March 2024 for one variant collapse into
            // one row dated 2024-03-01. Rows of one article and variant tie in the ROW_NUMBER
            // ordering, so their ID order is not fixed by the query.
            sqltext += " AND KHKVKBelegePositionen.MengeBasis > 0 \r\n" +
                        "   AND CAST(KHKVKBelegePositionen.Liefertermin AS DATE) < GETDATE() \r\n" +
                        "GROUP BY KHKVKBelegePositionen.Artikelnummer, KHKVKBelegePositionen.AuspraegungID \r\n" +
                        "   , CONVERT(DATE, DATEADD(month, DATEDIFF(month, 0, KHKVKBelegePositionen.Liefertermin), 0), 104) \r\n" +
                        "   , RIGHT(CONVERT(varchar(MAX), KHKVKBelegePositionen.Liefertermin, 106), 8) \r\n" +
                        "ORDER BY Artikelnummer, AuspraegungID ";

            // Only the SQL text is logged; parameter values are bound separately and do not appear
            // in it.
            TraceLog.LogVerbose(sqltext);
            // All four filter values and connId are always passed, even when the built text does
            // not use them; the property names must match the @ placeholders used in the helpers.
            var param = new
            {
                Mandant = manId,
                ArtikelnummerVon = filter.ArtikelnummerVon,
                ArtikelnummerBis = filter.ArtikelnummerBis,
                ArtikelgruppeVon = filter.ArtikelgruppeVon,
                ArtikelgruppeBis = filter.ArtikelgruppeBis,
                ConnId = connId
            };

            return conn.QueryWithUserFields<HistorieItem>(sqltext, param, trans);
        }

        /// <summary>
        /// Selects, joins and filters exactly like GetVKUmsatzMonat but buckets quantities by week.
        /// Only the Datum expression and its GROUP BY copy differ, so a change to joins or filters
        /// in one method has to be repeated in the other.
        /// </summary>
        public static IEnumerable<HistorieItem> GetVKUmsatzWoche(IDbConnection conn, IDbTransaction trans, short manId, FilterItem filter, abaEnum.AbsatzplanExportFilterModus exportFilterMode, abaEnum.AbsatzplanUmsatzExportModus umsatzExportModus, int connId)
        {
            // Datum is the Monday that starts the week of the delivery date. DATEDIFF(WEEK, ...)
            // counts Sunday boundaries from day 0, 1900-01-01, which is a Monday, and DATEADD adds
            // that many weeks back onto it. Subtracting one day first moves each Sunday into the
            // week before. Example: Sunday 2024-03-17 minus 1 is Saturday the 16th, which gives
            // Monday 2024-03-11. Monday the 18th minus 1 is Sunday the 17th, one boundary further,
            // which gives 2024-03-18.
            string sqltext = "SELECT ROW_NUMBER() OVER(ORDER BY KHKVKBelegePositionen.Artikelnummer, KHKVKBelegePositionen.AuspraegungID ASC) AS ID \r\n" +
                        ", REPLACE(KHKVKBelegePositionen.Artikelnummer, '_', '@#@') AS Artikelnummer \r\n" +
                        ", KHKVKBelegePositionen.AuspraegungID AS AuspraegungID \r\n" +
                        ", REPLACE(MIN(ELBELORArtikel.Matchcode), ';', ',') AS Matchcode \r\n" +
                        ", REPLACE(MIN(ELBELORVariantenAnzeigeTexte.AuspraegungText), ';', ',') AS AuspraegungText \r\n" +
                        ", MIN(KHKVKBelegePositionen.Hauptartikelgruppe) AS Hauptartikelgruppe \r\n" +
                        ", MIN(KHKVKBelegePositionen.Vaterartikelgruppe) AS Vaterartikelgruppe \r\n" +
                        ", MIN(KHKVKBelegePositionen.Artikelgruppe) AS Artikelgruppe \r\n" +
                        ", MIN(ELBELORArtikelgruppen.Bezeichnung) AS Bezeichnung \r\n" +
                        ", SUM(KHKVKBelegePositionen.MengeBasis * KHKVKBelegarten.StatistikWirkungUmsatz * 1) AS MengeBasis \r\n" +
                        ", MIN(ELBELORArtikel.Lagerfuehrung) AS Lagerfuehrung \r\n" +
                        ", CONVERT(DATE, DATEADD(week, DATEDIFF(WEEK, 0, KHKVKBelegePositionen.Liefertermin-1), 0), 104) AS Datum \r\n" +
                        ", RIGHT(CONVERT(varchar(MAX), KHKVKBelegePositionen.Liefertermin, 106), 8) AS Monat \r\n" +
                        ", MIN(ELBELORArtikel.Aktiv) AS Aktiv \r\n" +
                        "FROM KHKVKBelegePositionen WITH (READUNCOMMITTED) \r\n" +
                        "INNER JOIN ELBELORArtikel WITH (READUNCOMMITTED) ON KHKVKBelegePositionen.Artikelnummer = ELBELORArtikel.Artikelnummer \r\n" +
                        "  AND KHKVKBelegePositionen.Mandant = ELBELORArtikel.Mandant \r\n" +
                        "INNER JOIN ELBELORArtikelgruppen WITH (READUNCOMMITTED) ON ELBELORArtikel.Hauptartikelgruppe = ELBELORArtikelgruppen.Hauptartikelgruppe \r\n" +
                        "  AND ELBELORArtikel.Vaterartikelgruppe = ELBELORArtikelgruppen.VaterArtikelgruppe \r\n" +
                        "  AND ELBELORArtikel.Artikelgruppe = ELBELORArtikelgruppen.Artikelgruppe \r\n" +
                        "  AND ELBELORArtikel.Mandant = ELBELORArtikelgruppen.Mandant \r\n" +
                        "INNER JOIN KHKVKBelege WITH (READUNCOMMITTED) ON KHKVKBelegePositionen.BelID = KHKVKBelege.BelID \r\n" +
                        "  AND KHKVKBelegePositionen.Mandant = KHKVKBelege.Mandant \r\n" +
                        "INNER JOIN KHKVKBelegarten WITH (READUNCOMMITTED) ON KHKVKBelege.Belegkennzeichen = KHKVKBelegarten.Kennzeichen \r\n" +
                        "LEFT OUTER JOIN ELBELORVariantenAnzeigeTexte WITH (READUNCOMMITTED) ON KHKVKBelegePositionen.AuspraegungID = ELBELORVariantenAnzeigeTexte.AuspraegungID \r\n" +
                        "  AND KHKVKBelegePositionen.Mandant = ELBELORVariantenAnzeigeTexte.Mandant";

            if (exportFilterMode == abaEnum.AbsatzplanExportFilterModus.Auswahl)
                sqltext += " INNER JOIN tabaAbsatzplanungKIExport WITH (READUNCOMMITTED) ON tabaAbsatzplanungKIExport.Mandant = KHKVKBelegePositionen.Mandant \r\n" +
                           "   AND tabaAbsatzplanungKIExport.Artikelnummer = KHKVKBelegePositionen.Artikelnummer \r\n" +
                           "   AND tabaAbsatzplanungKIExport.AuspraegungID = KHKVKBelegePositionen.AuspraegungID";

            sqltext += " WHERE KHKVKBelegePositionen.Mandant = @Mandant";

            sqltext += GetVKFilterClause(filter, exportFilterMode);

            sqltext += "   AND KHKVKBelegarten.StatistikWirkungUmsatz = 1 ";

            // Same USER_Aktion handling as in the monthly sales query, including the silent
            // pass-through for unlisted modes.
            switch (umsatzExportModus)
            {
                case abaEnum.AbsatzplanUmsatzExportModus.VKUmsatzGesamt:
                    break;
                case abaEnum.AbsatzplanUmsatzExportModus.VKUmsatzNurAktion:
                    sqltext += "   AND KHKVKBelegePositionen.USER_Aktion = -1";
                    break;
                case abaEnum.AbsatzplanUmsatzExportModus.VKUmsatzOhneAktion:
                    sqltext += "   AND ISNULL(KHKVKBelegePositionen.USER_Aktion,0) = 0";
                    break;
            }

            // Grouping uses the week-start expression together with the Monat text, so each row
            // stands for one article, variant, week start and Monat value.
            sqltext += "  AND KHKVKBelegePositionen.MengeBasis > 0 \r\n" +
                        "   AND CAST(KHKVKBelegePositionen.Liefertermin AS DATE) < GETDATE() \r\n" +
                        "GROUP BY KHKVKBelegePositionen.Artikelnummer, KHKVKBelegePositionen.AuspraegungID \r\n" +
                        "   , CONVERT(DATE, DATEADD(week, DATEDIFF(WEEK, 0, KHKVKBelegePositionen.Liefertermin-1), 0), 104) \r\n" +
                        "   , RIGHT(CONVERT(varchar(MAX), KHKVKBelegePositionen.Liefertermin, 106), 8) \r\n" +
                        "ORDER BY Artikelnummer, AuspraegungID ";

            TraceLog.LogVerbose(sqltext);
            var param = new
            {
                Mandant = manId,
                ArtikelnummerVon = filter.ArtikelnummerVon,
                ArtikelnummerBis = filter.ArtikelnummerBis,
                ArtikelgruppeVon = filter.ArtikelgruppeVon,
                ArtikelgruppeBis = filter.ArtikelgruppeBis,
                ConnId = connId
            };

            return conn.QueryWithUserFields<HistorieItem>(sqltext, param, trans);
        }

        /// <summary>
        /// Returns stock-posting quantities from ELBELORLagerplatzbuchungen, summed per article and
        /// variant by movement month. A posting counts only if its movement type has
        /// USER_IstAbsatzplanKIWirksam equal to -1, its quantity is positive and its movement date
        /// is not after today. Unlike the sales methods, this one takes no USER_Aktion mode.
        /// </summary>
        public static IEnumerable<HistorieItem> GetLagerUmsatzMonat(IDbConnection conn, IDbTransaction trans, short manId, FilterItem filter, abaEnum.AbsatzplanExportFilterModus exportFilterMode, int connId)
        {
            // The article group columns come from ELBELORArtikel here rather than from the posting
            // rows. Datum is the first day of the month of the earliest movement date in each
            // group. The inner join to ELBELORLagerbewegungsarten drops postings whose
            // Bewegungsart has no entry there.
            string sqltext = "SELECT ROW_NUMBER() OVER(ORDER BY ELBELORLagerplatzbuchungen.Artikelnummer, ELBELORLagerplatzbuchungen.AuspraegungID ASC) AS ID \r\n" +
                        ", REPLACE(ELBELORLagerplatzbuchungen.Artikelnummer, '_', '@#@') AS Artikelnummer \r\n" +
                        ", ELBELORLagerplatzbuchungen.AuspraegungID AS AuspraegungID \r\n" +
                        ", REPLACE(MIN(ELBELORArtikel.Matchcode), ';', ',') AS Matchcode \r\n" +
                        ", REPLACE(MIN(ELBELORVariantenAnzeigeTexte.AuspraegungText), ';', ',') AS AuspraegungText \r\n" +
                        ", MIN(ELBELORArtikel.Hauptartikelgruppe) AS Hauptartikelgruppe \r\n" +
                        ", MIN(ELBELORArtikel.Vaterartikelgruppe) AS Vaterartikelgruppe \r\n" +
                        ", MIN(ELBELORArtikel.Artikelgruppe) AS Artikelgruppe \r\n" +
                        ", MIN(ELBELORArtikelgruppen.Bezeichnung) AS Bezeichnung \r\n" +
                        ", SUM(ELBELORLagerplatzbuchungen.MengeBasis) AS MengeBasis \r\n" +
                        ", MIN(ELBELORArtikel.Lagerfuehrung) AS Lagerfuehrung \r\n" +
                        ", CONVERT(DATE, DATEADD(month, DATEDIFF(month, 0, MIN(ELBELORLagerplatzbuchungen.Bewegungsdatum)), 0), 104) AS Datum \r\n" +
                        ", RIGHT(CONVERT(varchar(MAX), ELBELORLagerplatzbuchungen.Bewegungsdatum, 106), 8) AS Monat \r\n" +
                        ", MIN(ELBELORArtikel.Aktiv) AS Aktiv \r\n" +
                        "FROM ELBELORLagerplatzbuchungen WITH (READUNCOMMITTED) \r\n" +
                        "INNER JOIN ELBELORArtikel WITH (READUNCOMMITTED) ON ELBELORLagerplatzbuchungen.Artikelnummer = ELBELORArtikel.Artikelnummer \r\n" +
                        "  AND ELBELORLagerplatzbuchungen.Mandant = ELBELORArtikel.Mandant \r\n" +
                        "INNER JOIN ELBELORArtikelgruppen WITH (READUNCOMMITTED) ON ELBELORArtikel.Hauptartikelgruppe = ELBELORArtikelgruppen.Hauptartikelgruppe \r\n" +
                        "  AND ELBELORArtikel.Vaterartikelgruppe = ELBELORArtikelgruppen.VaterArtikelgruppe \r\n" +
                        "  AND ELBELORArtikel.Artikelgruppe = ELBELORArtikelgruppen.Artikelgruppe \r\n" +
                        "  AND ELBELORArtikel.Mandant = ELBELORArtikelgruppen.Mandant \r\n" +
                        "INNER JOIN ELBELORLagerbewegungsarten WITH (READUNCOMMITTED) ON ELBELORLagerbewegungsarten.Bewegungsart = ELBELORLagerplatzbuchungen.Bewegungsart \r\n" +
                        "LEFT OUTER JOIN ELBELORVariantenAnzeigeTexte WITH (READUNCOMMITTED) ON ELBELORVariantenAnzeigeTexte.AuspraegungID = ELBELORLagerplatzbuchungen.AuspraegungID \r\n" +
                        "  AND ELBELORVariantenAnzeigeTexte.Mandant = ELBELORLagerplatzbuchungen.Mandant";

            // As in the sales queries, this join has to precede the WHERE because
            // GetLagerFilterClause refers to its ConnId column in Auswahl mode.
            if (exportFilterMode == abaEnum.AbsatzplanExportFilterModus.Auswahl)
                sqltext += " INNER JOIN tabaAbsatzplanungKIExport WITH (READUNCOMMITTED) ON tabaAbsatzplanungKIExport.Mandant = ELBELORLagerplatzbuchungen.Mandant \r\n" +
                           "   AND tabaAbsatzplanungKIExport.Artikelnummer = ELBELORLagerplatzbuchungen.Artikelnummer \r\n" +
                           "   AND tabaAbsatzplanungKIExport.AuspraegungID = ELBELORLagerplatzbuchungen.AuspraegungID";

            sqltext += " WHERE ELBELORLagerplatzbuchungen.Mandant = @Mandant";

            // The helper's article-number bounds name ELBELORLagerplatzbuchungen columns, so
            // GetVKFilterClause cannot be used in its place here.
            sqltext += GetLagerFilterClause(filter, exportFilterMode);

            // The GROUP BY holds article, variant and the Monat text, so each row covers one
            // article, variant and month label. The date test on Bewegungsdatum includes today,
            // like the one in the sales queries.
            sqltext += " AND ELBELORLagerplatzbuchungen.MengeBasis > 0 \r\n" +
                        "   AND ELBELORLagerbewegungsarten.USER_IstAbsatzplanKIWirksam = -1 \r\n" +
                        "   AND CAST(ELBELORLagerplatzbuchungen.Bewegungsdatum AS DATE) < GETDATE() \r\n" +
                        "GROUP BY ELBELORLagerplatzbuchungen.Artikelnummer, ELBELORLagerplatzbuchungen.AuspraegungID \r\n" +
                        "   , RIGHT(CONVERT(varchar(MAX), ELBELORLagerplatzbuchungen.Bewegungsdatum, 106), 8) \r\n" +
                        "ORDER BY Artikelnummer, AuspraegungID ";

            TraceLog.LogVerbose(sqltext);
            var param = new
            {
                Mandant = manId,
                ArtikelnummerVon = filter.ArtikelnummerVon,
                ArtikelnummerBis = filter.ArtikelnummerBis,
                ArtikelgruppeVon = filter.ArtikelgruppeVon,
                ArtikelgruppeBis = filter.ArtikelgruppeBis,
                ConnId = connId
            };

            return conn.QueryWithUserFields<HistorieItem>(sqltext, param, trans);
        }

        /// <summary>
        /// Weekly counterpart of GetLagerUmsatzMonat; it uses the same Monday-based week expression
        /// as GetVKUmsatzWoche, applied to Bewegungsdatum.
        /// </summary>
        public static IEnumerable<HistorieItem> GetLagerUmsatzWoche(IDbConnection conn, IDbTransaction trans, short manId, FilterItem filter, abaEnum.AbsatzplanExportFilterModus exportFilterMode, int connId)
        {
            // The select list takes the week start from MIN(Bewegungsdatum) minus one day. GROUP
            // BY applies the same expression to each row's date, so all rows in a group map to the
            // same Monday and taking MIN does not change Datum.
            string sqltext = "SELECT ROW_NUMBER() OVER(ORDER BY ELBELORLagerplatzbuchungen.Artikelnummer, ELBELORLagerplatzbuchungen.AuspraegungID ASC) AS ID \r\n" +
                        ", REPLACE(ELBELORLagerplatzbuchungen.Artikelnummer, '_', '@#@') AS Artikelnummer \r\n" +
                        ", ELBELORLagerplatzbuchungen.AuspraegungID AS AuspraegungID \r\n" +
                        ", REPLACE(MIN(ELBELORArtikel.Matchcode), ';', ',') AS Matchcode \r\n" +
                        ", REPLACE(MIN(ELBELORVariantenAnzeigeTexte.AuspraegungText), ';', ',') AS AuspraegungText \r\n" +
                        ", MIN(ELBELORArtikel.Hauptartikelgruppe) AS Hauptartikelgruppe \r\n" +
                        ", MIN(ELBELORArtikel.Vaterartikelgruppe) AS Vaterartikelgruppe \r\n" +
                        ", MIN(ELBELORArtikel.Artikelgruppe) AS Artikelgruppe \r\n" +
                        ", MIN(ELBELORArtikelgruppen.Bezeichnung) AS Bezeichnung \r\n" +
                        ", SUM(ELBELORLagerplatzbuchungen.MengeBasis) AS MengeBasis \r\n" +
                        ", MIN(ELBELORArtikel.Lagerfuehrung) AS Lagerfuehrung \r\n" +
                        ", CONVERT(DATE, DATEADD(week, DATEDIFF(WEEK, 0, MIN(ELBELORLagerplatzbuchungen.Bewegungsdatum)-1), 0), 104) AS Datum \r\n" +
                        ", RIGHT(CONVERT(varchar(MAX), ELBELORLagerplatzbuchungen.Bewegungsdatum, 106), 8) AS Monat \r\n" +
                        ", MIN(ELBELORArtikel.Aktiv) AS Aktiv \r\n" +
                        "FROM ELBELORLagerplatzbuchungen WITH (READUNCOMMITTED) \r\n" +
                        "INNER JOIN ELBELORArtikel WITH (READUNCOMMITTED) ON ELBELORLagerplatzbuchungen.Artikelnummer = ELBELORArtikel.Artikelnummer \r\n" +
                        "  AND ELBELORLagerplatzbuchungen.Mandant = ELBELORArtikel.Mandant \r\n" +
                        "INNER JOIN ELBELORArtikelgruppen WITH (READUNCOMMITTED) ON ELBELORArtikel.Hauptartikelgruppe = ELBELORArtikelgruppen.Hauptartikelgruppe \r\n" +
                        "  AND ELBELORArtikel.Vaterartikelgruppe = ELBELORArtikelgruppen.VaterArtikelgruppe \r\n" +
                        "  AND ELBELORArtikel.Artikelgruppe = ELBELORArtikelgruppen.Artikelgruppe \r\n" +
                        "  AND ELBELORArtikel.Mandant = ELBELORArtikelgruppen.Mandant \r\n" +
                        "INNER JOIN ELBELORLagerbewegungsarten WITH (READUNCOMMITTED) ON ELBELORLagerbewegungsarten.Bewegungsart = ELBELORLagerplatzbuchungen.Bewegungsart \r\n" +
                        "LEFT OUTER JOIN ELBELORVariantenAnzeigeTexte WITH (READUNCOMMITTED) ON ELBELORVariantenAnzeigeTexte.AuspraegungID = ELBELORLagerplatzbuchungen.AuspraegungID \r\n" +
                        "  AND ELBELORVariantenAnzeigeTexte.Mandant = ELBELORLagerplatzbuchungen.Mandant";

            if (exportFilterMode == abaEnum.AbsatzplanExportFilterModus.Auswahl)
                sqltext += " INNER JOIN tabaAbsatzplanungKIExport WITH (READUNCOMMITTED) ON tabaAbsatzplanungKIExport.Mandant = ELBELORLagerplatzbuchungen.Mandant \r\n" +
                           "   AND tabaAbsatzplanungKIExport.Artikelnummer = ELBELORLagerplatzbuchungen.Artikelnummer \r\n" +
                           "   AND tabaAbsatzplanungKIExport.AuspraegungID = ELBELORLagerplatzbuchungen.AuspraegungID";

            sqltext += " WHERE ELBELORLagerplatzbuchungen.Mandant = @Mandant";

            sqltext += GetLagerFilterClause(filter, exportFilterMode);

            sqltext += " AND ELBELORLagerplatzbuchungen.MengeBasis > 0 \r\n" +
                        "   AND ELBELORLagerbewegungsarten.USER_IstAbsatzplanKIWirksam = -1 \r\n" +
                        "   AND CAST(ELBELORLagerplatzbuchungen.Bewegungsdatum AS DATE) < GETDATE() \r\n" +
                        "GROUP BY ELBELORLagerplatzbuchungen.Artikelnummer, ELBELORLagerplatzbuchungen.AuspraegungID \r\n" +
                        "   , CONVERT(DATE, DATEADD(week, DATEDIFF(WEEK, 0, ELBELORLagerplatzbuchungen.Bewegungsdatum-1), 0), 104) \r\n" +
                        "   , RIGHT(CONVERT(varchar(MAX), ELBELORLagerplatzbuchungen.Bewegungsdatum, 106), 8) \r\n" +
                        "ORDER BY Artikelnummer, AuspraegungID ";

            TraceLog.LogVerbose(sqltext);
            var param = new
            {
                Mandant = manId,
                ArtikelnummerVon = filter.ArtikelnummerVon,
                ArtikelnummerBis = filter.ArtikelnummerBis,
                ArtikelgruppeVon = filter.ArtikelgruppeVon,
                ArtikelgruppeBis = filter.ArtikelgruppeBis,
                ConnId = connId
            };

            return conn.QueryWithUserFields<HistorieItem>(sqltext, param, trans);
        }

        /// <summary>
        /// Builds the extra WHERE conditions for the sales queries as a string that is either empty
        /// or starts with AND. NurAktiveArtikel applies in every mode. Alle adds nothing more,
        /// Auswahl keeps only export rows tagged with the caller's ConnId, and Filter applies the
        /// article-number and article-group bounds. Any other mode value adds only the
        /// active-article condition.
        /// </summary>
        private static string GetVKFilterClause(FilterItem filter, abaEnum.AbsatzplanExportFilterModus exportFilterMode)
        {
            string sqlClause = string.Empty;

            // Aktiv is compared with -1 for true, the same encoding the USER_Aktion and
            // USER_IstAbsatzplanKIWirksam checks use.
            if (filter.NurAktiveArtikel) sqlClause += " AND ELBELORArtikel.Aktiv = -1";

            switch (exportFilterMode)
            {
                case abaEnum.AbsatzplanExportFilterModus.Alle:
                    break;
                // Works only because the calling query added the tabaAbsatzplanungKIExport join
                // for this same mode; connId picks which rows of that table apply.
                case abaEnum.AbsatzplanExportFilterModus.Auswahl:
                    sqlClause += "   AND tabaAbsatzplanungKIExport.ConnId = @ConnId ";
                    break;
                // Each bound is optional and inclusive: a null, empty or whitespace value leaves
                // that side open. For example, with only ArtikelnummerVon set to 'A100', every
                // article comparing at or above 'A100' is returned.
                case abaEnum.AbsatzplanExportFilterModus.Filter:
                    if (!string.IsNullOrWhiteSpace(filter.ArtikelnummerVon)) sqlClause += " AND KHKVKBelegePositionen.Artikelnummer >= @ArtikelnummerVon";
                    if (!string.IsNullOrWhiteSpace(filter.ArtikelnummerBis)) sqlClause += " AND KHKVKBelegePositionen.Artikelnummer <= @ArtikelnummerBis";
                    if (!string.IsNullOrWhiteSpace(filter.ArtikelgruppeVon)) sqlClause += " AND ELBELORArtikel.Artikelgruppe >= @ArtikelgruppeVon";
                    if (!string.IsNullOrWhiteSpace(filter.ArtikelgruppeBis)) sqlClause += " AND ELBELORArtikel.Artikelgruppe <= @ArtikelgruppeBis";
                    break;
            }

            return sqlClause;
        }

        /// <summary>
        /// Follows the same rules as GetVKFilterClause, but its article-number bounds refer to
        /// ELBELORLagerplatzbuchungen, the table the stock queries select from. A new filter option
        /// has to be added to both helpers to keep the sales and stock results consistent.
        /// </summary>
        private static string GetLagerFilterClause(FilterItem filter, abaEnum.AbsatzplanExportFilterModus exportFilterMode)
        {
            string sqlClause = string.Empty;

            if (filter.NurAktiveArtikel) sqlClause += " AND ELBELORArtikel.Aktiv = -1";

            switch (exportFilterMode)
            {
                case abaEnum.AbsatzplanExportFilterModus.Alle:
                    break;
                case abaEnum.AbsatzplanExportFilterModus.Auswahl:
                    sqlClause += "   AND tabaAbsatzplanungKIExport.ConnId = @ConnId ";
                    break;
                case abaEnum.AbsatzplanExportFilterModus.Filter:
                    if (!string.IsNullOrWhiteSpace(filter.ArtikelnummerVon)) sqlClause += " AND ELBELORLagerplatzbuchungen.Artikelnummer >= @ArtikelnummerVon";
                    if (!string.IsNullOrWhiteSpace(filter.ArtikelnummerBis)) sqlClause += " AND ELBELORLagerplatzbuchungen.Artikelnummer <= @ArtikelnummerBis";
                    if (!string.IsNullOrWhiteSpace(filter.ArtikelgruppeVon)) sqlClause += " AND ELBELORArtikel.Artikelgruppe >= @ArtikelgruppeVon";
                    if (!string.IsNullOrWhiteSpace(filter.ArtikelgruppeBis)) sqlClause += " AND ELBELORArtikel.Artikelgruppe <= @ArtikelgruppeBis";
                    break;
            }

            return sqlClause;
        }

        #endregion Methods
    }
}
