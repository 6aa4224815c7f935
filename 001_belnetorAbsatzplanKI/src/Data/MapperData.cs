/*
 * Builds and runs two aggregate queries for one client (Mandant). GetVerkauf totals delivered
 * quantities from sales document positions, and GetLager totals quantities from stock postings.
 * Each groups by article number and variant (AuspraegungID) and keeps only rows dated before
 * today. Both assemble the SQL in a fixed order: the base SELECT with joins, an optional join on
 * tabaAbsatzplanungKIExport, the WHERE on Mandant, the clause from GetFilterClause, then the fixed
 * conditions with GROUP BY and ORDER BY. GetFilterClause is shared by both and turns the
 * FilterItem and export filter mode into extra AND predicates whose parameters the callers always
 * supply.
 */
using belnetor.AbsatzplanKI.Entities;
using static belnetor.AbsatzplanKI.abaEnum;

using belnetor.Sage100.Integration.Logging;

using belnetor.Shared.Data;
using Dapper;
using System.Collections.Generic;
using System.Data;

namespace belnetor.AbsatzplanKI.Data
{
    public static class MapperData
    {
        /// <summary>
        /// Returns one row per article and variant that has at least one qualifying sales position.
        /// The connId is used only by the Auswahl mode.
        /// </summary>
        public static IEnumerable<MapperItem> GetVerkauf(IDbConnection conn, IDbTransaction trans, short manId, FilterItem filter, AbsatzplanExportFilterModus exportFilterMode, int connId)
        {
            // ROW_NUMBER is evaluated after GROUP BY, so ID numbers the groups and not the
            // positions, starting at 1 for the first article/variant in sort order. The MIN over
            // article, group and text columns picks one value per group, and REPLACE turns
            // semicolons in the texts into commas. All tables are read with READUNCOMMITTED, so
            // uncommitted rows of other transactions can be included.
            string commandText = @"
SELECT
  ROW_NUMBER() OVER(ORDER BY KHKVKBelegePositionen.Artikelnummer, KHKVKBelegePositionen.AuspraegungID ASC) AS ID
, KHKVKBelegePositionen.Artikelnummer AS Artikelnummer
, KHKVKBelegePositionen.AuspraegungID AS AuspraegungID
, REPLACE(MIN(ELBELORArtikel.Matchcode), ';', ',') AS Matchcode
, REPLACE(MIN(ELBELORVariantenAnzeigeTexte.AuspraegungText), ';', ',') AS AuspraegungText
, MIN(KHKVKBelegePositionen.Hauptartikelgruppe) AS Hauptartikelgruppe
, MIN(KHKVKBelegePositionen.Vaterartikelgruppe) AS Vaterartikelgruppe
, MIN(KHKVKBelegePositionen.Artikelgruppe) AS Artikelgruppe
, MIN(ELBELORArtikelgruppen.Bezeichnung) AS Bezeichnung
, SUM(KHKVKBelegePositionen.MengeBasis * KHKVKBelegarten.StatistikWirkungUmsatz * 1) AS MengeBasis
, MIN(ELBELORArtikel.Lagerfuehrung) AS Lagerfuehrung
, MIN(KHKVKBelegePositionen.Liefertermin) AS MinDatum
, MAX(KHKVKBelegePositionen.Liefertermin) AS MaxDatum
, MIN(ELBELORArtikel.Aktiv) AS Aktiv
FROM KHKVKBelegePositionen WITH(READUNCOMMITTED)
INNER JOIN ELBELORArtikel WITH(READUNCOMMITTED) ON KHKVKBelegePositionen.Artikelnummer = ELBELORArtikel.Artikelnummer
  AND KHKVKBelegePositionen.Mandant = ELBELORArtikel.Mandant
INNER JOIN ELBELORArtikelgruppen WITH(READUNCOMMITTED) ON ELBELORArtikel.Hauptartikelgruppe = ELBELORArtikelgruppen.Hauptartikelgruppe
  AND ELBELORArtikel.Vaterartikelgruppe = ELBELORArtikelgruppen.VaterArtikelgruppe
  AND ELBELORArtikel.Artikelgruppe = ELBELORArtikelgruppen.Artikelgruppe
  AND ELBELORArtikel.Mandant = ELBELORArtikelgruppen.Mandant
INNER JOIN KHKVKBelege WITH(READUNCOMMITTED) ON KHKVKBelegePositionen.BelID = KHKVKBelege.BelID
  AND KHKVKBelegePositionen.Mandant = KHKVKBelege.Mandant
INNER JOIN KHKVKBelegarten WITH(READUNCOMMITTED) ON KHKVKBelege.Belegkennzeichen = KHKVKBelegarten.Kennzeichen
LEFT OUTER JOIN ELBELORVariantenAnzeigeTexte WITH(READUNCOMMITTED) ON KHKVKBelegePositionen.AuspraegungID = ELBELORVariantenAnzeigeTexte.AuspraegungID
  AND KHKVKBelegePositionen.Mandant = ELBELORVariantenAnzeigeTexte.Mandant";

            // In Auswahl mode only articles/variants listed in tabaAbsatzplanungKIExport are kept.
            // This join must be appended before the WHERE, and the ConnId condition that
            // GetFilterClause adds for the same mode refers to it.
            if (exportFilterMode == AbsatzplanExportFilterModus.Auswahl)
                commandText += @" INNER JOIN tabaAbsatzplanungKIExport WITH(READUNCOMMITTED) ON tabaAbsatzplanungKIExport.Mandant = KHKVKBelegePositionen.Mandant
    AND tabaAbsatzplanungKIExport.Artikelnummer = KHKVKBelegePositionen.Artikelnummer
    AND tabaAbsatzplanungKIExport.AuspraegungID = KHKVKBelegePositionen.AuspraegungID";

            // GetFilterClause returns predicates that each start with AND, so they must follow
            // this WHERE.
            commandText += @" WHERE KHKVKBelegePositionen.Mandant = @Mandant";

            // Filter
            commandText += GetFilterClause(filter, exportFilterMode);
            
            // Only positive base quantities, document types with StatistikWirkungUmsatz = 1 and
            // delivery dates before today's date (time of day ignored) are summed. Because of the
            // second condition the factor in the SUM is always 1, so positions with 5 and 3 give
            // MengeBasis 8.
            commandText += @"
  AND KHKVKBelegePositionen.MengeBasis > 0
  AND KHKVKBelegarten.StatistikWirkungUmsatz = 1
  AND CAST(KHKVKBelegePositionen.Liefertermin AS DATE) < CAST(GETDATE() AS DATE)
GROUP BY KHKVKBelegePositionen.Artikelnummer, KHKVKBelegePositionen.AuspraegungID
ORDER BY Artikelnummer, AuspraegungID
";
            // The complete SQL text goes to the verbose trace before the query runs.
            TraceLog.LogVerbose(commandText);
            // All filter values are passed whatever clauses were appended; the property names must
            // match the @ placeholders used here and in GetFilterClause.
            var queryParams = new { Mandant = manId, 
                ArtikelnummerVon = filter.ArtikelnummerVon, 
                ArtikelnummerBis = filter.ArtikelnummerBis, 
                ArtikelgruppeVon = filter.ArtikelgruppeVon, 
                ArtikelgruppeBis = filter.ArtikelgruppeBis, 
                ConnId = connId
            };

            return conn.QueryWithUserFields<MapperItem>(commandText, queryParams, trans, true, 0);
        }

        /// <summary>
        /// Same shape as GetVerkauf, but it sums stock postings by posting date (Bewegungsdatum),
        /// and the group columns come from the article master rather than from the posting row.
        /// </summary>
        public static IEnumerable<MapperItem> GetLager(IDbConnection conn, IDbTransaction trans, short manId, FilterItem filter, AbsatzplanExportFilterModus exportFilterMode, int connId)
        {
            string commandText = @"
SELECT
  ROW_NUMBER() OVER(ORDER BY ELBELORLagerplatzbuchungen.Artikelnummer, ELBELORLagerplatzbuchungen.AuspraegungID ASC) AS ID
, ELBELORLagerplatzbuchungen.Artikelnummer AS Artikelnummer
, ELBELORLagerplatzbuchungen.AuspraegungID AS AuspraegungID
, REPLACE(MIN(ELBELORArtikel.Matchcode), ';', ',') AS Matchcode
, REPLACE(MIN(ELBELORVariantenAnzeigeTexte.AuspraegungText), ';', ',') AS AuspraegungText
, MIN(ELBELORArtikel.Hauptartikelgruppe) AS Hauptartikelgruppe
, MIN(ELBELORArtikel.Vaterartikelgruppe) AS Vaterartikelgruppe
, MIN(ELBELORArtikel.Artikelgruppe) AS Artikelgruppe
, MIN(ELBELORArtikelgruppen.Bezeichnung) AS Bezeichnung
, SUM(ELBELORLagerplatzbuchungen.MengeBasis * ELBELORLagerbewegungsarten.Bestandswirkung * 1) AS MengeBasis
, MIN(ELBELORArtikel.Lagerfuehrung) AS Lagerfuehrung
, MIN(ELBELORLagerplatzbuchungen.Bewegungsdatum) AS MinDatum
, MAX(ELBELORLagerplatzbuchungen.Bewegungsdatum) AS MaxDatum
, MIN(ELBELORArtikel.Aktiv) AS Aktiv
FROM ELBELORLagerplatzbuchungen WITH(READUNCOMMITTED)
INNER JOIN ELBELORArtikel WITH(READUNCOMMITTED) ON ELBELORLagerplatzbuchungen.Artikelnummer = ELBELORArtikel.Artikelnummer
  AND ELBELORLagerplatzbuchungen.Mandant = ELBELORArtikel.Mandant
INNER JOIN ELBELORArtikelgruppen WITH(READUNCOMMITTED) ON ELBELORArtikel.Hauptartikelgruppe = ELBELORArtikelgruppen.Hauptartikelgruppe
  AND ELBELORArtikel.Vaterartikelgruppe = ELBELORArtikelgruppen.VaterArtikelgruppe
  AND ELBELORArtikel.Artikelgruppe = ELBELORArtikelgruppen.Artikelgruppe
  AND ELBELORArtikel.Mandant = ELBELORArtikelgruppen.Mandant
INNER JOIN ELBELORLagerbewegungsarten WITH(READUNCOMMITTED) ON ELBELORLagerplatzbuchungen.Bewegungsart = ELBELORLagerbewegungsarten.Bewegungsart
LEFT OUTER JOIN ELBELORVariantenAnzeigeTexte WITH(READUNCOMMITTED) ON ELBELORLagerplatzbuchungen.AuspraegungID = ELBELORVariantenAnzeigeTexte.AuspraegungID
  AND ELBELORLagerplatzbuchungen.Mandant = ELBELORVariantenAnzeigeTexte.Mandant";

            if (exportFilterMode == AbsatzplanExportFilterModus.Auswahl)
                commandText += @" INNER JOIN tabaAbsatzplanungKIExport WITH(READUNCOMMITTED) ON tabaAbsatzplanungKIExport.Mandant = ELBELORLagerplatzbuchungen.Mandant
    AND tabaAbsatzplanungKIExport.Artikelnummer = ELBELORLagerplatzbuchungen.Artikelnummer
    AND tabaAbsatzplanungKIExport.AuspraegungID = ELBELORLagerplatzbuchungen.AuspraegungID";

            commandText += @" WHERE ELBELORLagerplatzbuchungen.Mandant = @Mandant";

            // Filter
            commandText += GetFilterClause(filter, exportFilterMode);

            // Keeps positive quantities of movement types with Bestandswirkung = 1 dated before
            // today, so the SUM factor is always 1 here as well.
            commandText += @"
  AND ELBELORLagerplatzbuchungen.MengeBasis > 0
  AND ELBELORLagerbewegungsarten.Bestandswirkung = 1
  AND CAST(ELBELORLagerplatzbuchungen.Bewegungsdatum AS DATE) < CAST(GETDATE() AS DATE)
GROUP BY ELBELORLagerplatzbuchungen.Artikelnummer, ELBELORLagerplatzbuchungen.AuspraegungID
ORDER BY Artikelnummer, AuspraegungID
";
            TraceLog.LogVerbose(commandText);
            var queryParams = new
            {
                Mandant = manId,
                ArtikelnummerVon = filter.ArtikelnummerVon,
                ArtikelnummerBis = filter.ArtikelnummerBis,
                ArtikelgruppeVon = filter.ArtikelgruppeVon,
                ArtikelgruppeBis = filter.ArtikelgruppeBis,
                ConnId = connId
            };

            return conn.QueryWithUserFields<MapperItem>(commandText, queryParams, trans, true, 0);
        }


        private static string GetFilterClause(FilterItem filter, AbsatzplanExportFilterModus exportFilterMode)
        {
            // Starts empty; the active-only condition (Aktiv = -1 counts as active) comes first,
            // and the mode-specific predicates are appended after it.
            string sqlFilter = string.Empty;

            // Aktive Artikel Filter
            if (filter.NurAktiveArtikel)
                sqlFilter = " AND ELBELORArtikel.Aktiv = -1";

            switch(exportFilterMode)
            {
                case AbsatzplanExportFilterModus.Alle:
                    break;
                case AbsatzplanExportFilterModus.Auswahl:
                    // Needs the tabaAbsatzplanungKIExport join that the callers add only in this
                    // mode; @ConnId limits it to the selection stored under this connection id.
                    sqlFilter += "   AND tabaAbsatzplanungKIExport.ConnId = @ConnId ";
                    break;
                case AbsatzplanExportFilterModus.Filter:
                    // Artikelnummer
                    if (!string.IsNullOrWhiteSpace(filter.ArtikelnummerVon))
                        sqlFilter += " AND ELBELORArtikel.Artikelnummer >= @ArtikelnummerVon";
                    if (!string.IsNullOrWhiteSpace(filter.ArtikelnummerBis))
                        sqlFilter += " AND ELBELORArtikel.Artikelnummer <= @ArtikelnummerBis";

                    // Artikelgruppen
                    if (!string.IsNullOrWhiteSpace(filter.ArtikelgruppeVon))
                        sqlFilter += " AND ELBELORArtikel.Artikelgruppe >= @ArtikelgruppeVon";
                    if (!string.IsNullOrWhiteSpace(filter.ArtikelgruppeBis))
                        sqlFilter += " AND ELBELORArtikel.Artikelgruppe <= @ArtikelgruppeBis";
                    break;
            }

            return sqlFilter;
        }
    }
}
