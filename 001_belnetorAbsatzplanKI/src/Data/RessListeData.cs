/*
 * Reads the resource list (abaDisRessListe) of one client, where each row links a head article and
 * variant to a resource article and variant with quantity, conversion factor, unit and list level.
 * Get joins the variant texts and article masters of both sides, appends predicates from
 * GetFilterClause and sorts the result. CheckInstalledDisposition reports whether a database
 * object with the table's name exists.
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
    public static class RessListeData
    {
        /// <summary>
        /// Unlike the queries in MapperData, every join here is INNER, so a row is dropped when
        /// either variant has no entry in ELBELORVariantenAnzeigeTexte or either article is missing
        /// in ELBELORArtikel. Auswahl mode adds no condition here, so it returns the same rows as
        /// Alle.
        /// </summary>
        public static IEnumerable<RessListeItem> Get(IDbConnection conn, IDbTransaction trans, short manId, FilterItem filter, AbsatzplanExportFilterModus exportFilterMode)
        {
            // The aliases artKopf and artRess are referenced by GetFilterClause, so both must keep
            // these names.
            string commandText = @"
SELECT
  abaDisRessListe.ID AS ID
, abaDisRessListe.Artikelnummer AS Artikelnummer
, abaDisRessListe.AuspraegungIDKopf AS AuspraegungIDKopf
, REPLACE(abaDisRessListe.Matchcode, ';', ',') AS Matchcode
, abaDisRessListe.Ressourcenummer AS Ressourcenummer
, abaDisRessListe.RessAuspraegungID AS RessAuspraegungID
, REPLACE(abaDisRessListe.RessMatchcode, ';', ',') AS RessMatchcode
, abaDisRessListe.Menge AS Menge
, abaDisRessListe.UmrechnungsFaktor AS UmrechnungsFaktor
, abaDisRessListe.Lagermengeneinheit AS Lagermengeneinheit
, abaDisRessListe.ResslistenEbene AS ResslistenEbene
, REPLACE(vatKopf.AuspraegungText, ';', ',') AS AuspraegungTextKopf
, REPLACE(vatRess.AuspraegungText, ';', ',') AS AuspraegungTextRessource
FROM abaDisRessListe WITH(READUNCOMMITTED)
INNER JOIN ELBELORVariantenAnzeigeTexte AS vatKopf WITH(READUNCOMMITTED) ON abaDisRessListe.Mandant = vatKopf.Mandant
    AND abaDisRessListe.AuspraegungIDKopf = vatKopf.AuspraegungID
INNER JOIN ELBELORVariantenAnzeigeTexte AS vatRess WITH(READUNCOMMITTED) ON abaDisRessListe.Mandant = vatRess.Mandant
    AND abaDisRessListe.RessAuspraegungID = vatRess.AuspraegungID
INNER JOIN ELBELORArtikel AS artKopf WITH(READUNCOMMITTED) ON abaDisRessListe.Mandant = artKopf.Mandant
    AND abaDisRessListe.Artikelnummer = artKopf.Artikelnummer
INNER JOIN ELBELORArtikel AS artRess WITH(READUNCOMMITTED) ON abaDisRessListe.Mandant = artRess.Mandant
    AND abaDisRessListe.Ressourcenummer = artRess.Artikelnummer
WHERE abaDisRessListe.Mandant = @Mandant";
            
            // Filter
            commandText += GetFilterClause(filter, exportFilterMode);
            // Sorted by ID first; the remaining keys only order rows with the same ID.
            commandText += " ORDER BY ID, Artikelnummer, AuspraegungIDKopf, Ressourcenummer, RessAuspraegungID, ResslistenEbene";

            TraceLog.LogVerbose(commandText);
            // No ConnId is passed, since the filter clause built here never refers to it.
            var queryParams = new
            {
                Mandant = manId,
                ArtikelnummerVon = filter.ArtikelnummerVon,
                ArtikelnummerBis = filter.ArtikelnummerBis,
                ArtikelgruppeVon = filter.ArtikelgruppeVon,
                ArtikelgruppeBis = filter.ArtikelgruppeBis
            };

            return conn.QueryWithUserFields<RessListeItem>(commandText, queryParams, trans, true, 0);
        }

        /// <summary>
        /// A row matches when either the head article or the resource article fits, so a head
        /// article outside a range still appears through a resource inside it.
        /// </summary>
        private static string GetFilterClause(FilterItem filter, AbsatzplanExportFilterModus exportFilterMode)
        {
            string sqlFilter = string.Empty;

            // With active-only, both the head and the resource article must have Aktiv = -1.
            if (filter.NurAktiveArtikel)
                sqlFilter += " AND (artKopf.Aktiv = -1 AND artRess.Aktiv = -1)";

            switch (exportFilterMode)
            {
                case AbsatzplanExportFilterModus.Alle:
                    break;
                case AbsatzplanExportFilterModus.Auswahl:
                    break;
                // Group filter: with Von "A" and Bis "C", a row with head group "B" and resource
                // group "X" passes because the head side lies in the range. With only one bound
                // set, that bound alone is tested on both sides.
                case AbsatzplanExportFilterModus.Filter:
                    // Artikelgruppen
                    if(!string.IsNullOrWhiteSpace(filter.ArtikelgruppeVon) && !string.IsNullOrWhiteSpace(filter.ArtikelgruppeBis))
                        sqlFilter += " AND ((artKopf.Artikelgruppe >= @ArtikelgruppeVon AND artKopf.Artikelgruppe <= @ArtikelgruppeBis)" +
                            " OR (artRess.Artikelgruppe >= @ArtikelgruppeVon AND artRess.Artikelgruppe <= @ArtikelgruppeBis))";
                    else if(!string.IsNullOrWhiteSpace(filter.ArtikelgruppeVon) && string.IsNullOrWhiteSpace(filter.ArtikelgruppeBis))
                        sqlFilter += " AND (artKopf.Artikelgruppe >= @ArtikelgruppeVon OR artRess.Artikelgruppe >= @ArtikelgruppeVon)";
                    else if(string.IsNullOrWhiteSpace(filter.ArtikelgruppeVon) && !string.IsNullOrWhiteSpace(filter.ArtikelgruppeBis))
                        sqlFilter += " AND (artKopf.Artikelgruppe <= @ArtikelgruppeBis OR artRess.Artikelgruppe <= @ArtikelgruppeBis)";
                        
                    // Artikelnummer
                    string filterKopf = string.Empty;
                    string filterKopfBis = string.Empty;
                    string filterRess = string.Empty;
                    string filterRessBis = string.Empty;
                    // filterKopf and filterRess are filled exactly when ArtikelnummerVon is not
                    // blank, and the two Bis strings exactly when ArtikelnummerBis is not blank.
                    if (!string.IsNullOrWhiteSpace(filter.ArtikelnummerVon))
                    {
                        filterKopf += "abaDisRessListe.Artikelnummer >= @ArtikelnummerVon";
                        filterRess += "abaDisRessListe.Ressourcenummer >= @ArtikelnummerVon";
                    }
                    if (!string.IsNullOrWhiteSpace(filter.ArtikelnummerBis))
                    {
                        filterKopfBis += "abaDisRessListe.Artikelnummer <= @ArtikelnummerBis";
                        filterRessBis += "abaDisRessListe.Ressourcenummer <= @ArtikelnummerBis";
                    }
                    // Produces one bracketed OR of the head range and the resource range. Von 100
                    // and Bis 200 give AND ( (Artikelnummer >= @ArtikelnummerVon AND Artikelnummer
                    // <= @ArtikelnummerBis) OR (Ressourcenummer >= @ArtikelnummerVon AND
                    // Ressourcenummer <= @ArtikelnummerBis) ). The outer condition ensures one
                    // branch of each half is taken, so the brackets are never empty.
                    if(!string.IsNullOrWhiteSpace(filter.ArtikelnummerVon) || !string.IsNullOrWhiteSpace(filter.ArtikelnummerBis))
                    {
                        sqlFilter += " AND (";
                        if (!string.IsNullOrWhiteSpace(filterKopf) && !string.IsNullOrWhiteSpace(filterKopfBis))
                            sqlFilter += " (" + filterKopf + " AND " + filterKopfBis + ") ";
                        else if (!string.IsNullOrWhiteSpace(filterKopf) && string.IsNullOrWhiteSpace(filterKopfBis))
                            sqlFilter += " (" + filterKopf + ") ";
                        else if (string.IsNullOrWhiteSpace(filterKopf) && !string.IsNullOrWhiteSpace(filterKopfBis))
                            sqlFilter += " (" + filterKopfBis + ") ";

                        if (!string.IsNullOrWhiteSpace(filterRess) && !string.IsNullOrWhiteSpace(filterRessBis))
                            sqlFilter += " OR (" + filterRess + " AND " + filterRessBis + ") ";
                        else if (!string.IsNullOrWhiteSpace(filterRess) && string.IsNullOrWhiteSpace(filterRessBis))
                            sqlFilter += " OR (" + filterRess + ") ";
                        else if (string.IsNullOrWhiteSpace(filterRess) && !string.IsNullOrWhiteSpace(filterRessBis))
                            sqlFilter += " OR (" + filterRessBis + ") ";

                        sqlFilter += " )";
                    }
                    
                    break;
            }

            return sqlFilter;
        }

        /// <summary>
        /// Searches sys.objects of the current database, which matches an object of any type and
        /// schema with that name; only a result of 1 counts as installed.
        /// </summary>
        public static bool CheckInstalledDisposition(IDbConnection conn, IDbTransaction trans)
        {
            // Prüfen, ob die Tabelle der Ressourcenliste vorhanden ist
            string commandText = "SELECT 1 FROM sys.objects o where o.name = @Table";

            var result = conn.QueryWithUserFieldsFirstOrDefault<int>(
                commandText,
                new
                {
                    Table = "abaDisRessListe"
                },
                trans);

            if (result == 1)
                return true;

            return false;
        }
    }
}
