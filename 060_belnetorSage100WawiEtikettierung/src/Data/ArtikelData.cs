/*
 * Loads active article rows for one client together with their variant and EAN rows, and every
 * query uses readuncommitted table hints and the caller's transaction. GetList builds the main
 * query from optional range and group filters. It then fills each returned article's Varianten and
 * ArtikelEan lists by calling GetVarianten and GetArtikelEan once per article, so a list of n
 * articles costs 2n+1 queries.
 */
namespace belnetor.Sage100.Wawi.Etikettierung.Data
{
    using belnetor.Sage100.Wawi.Etikettierung.Entities;
    using belnetor.Shared.Data;
    using ArtikelItem = belnetor.Sage100.Wawi.Etikettierung.Entities.ArtikelItem;
    using System.Collections.Generic;
    using System.Data;
    using System.Linq;
    using System.Text;

    public static class ArtikelData
    {
        /// <summary>
        /// Returns every variant row of one article for the client, ordered by AuspraegungId; an
        /// article without variants yields an empty list.
        /// </summary>
        public static List<ArtikelVariantItem> GetVarianten(IDbConnection conn, IDbTransaction transaction, short manId, string artikelnummer)
        {
            var sql = "select * from ELBELORArtikelVarianten with (readuncommitted) where Mandant=@Mandant and Artikelnummer=@Artikelnummer order by AuspraegungId";

            return conn.QueryWithUserFields<ArtikelVariantItem>(sql, new { Mandant = manId, Artikelnummer = artikelnummer }, transaction).ToList();
        }
        /// <summary>
        /// Same as the overload above but restricted to one AuspraegungId, so only the rows of that
        /// single variant come back; GetList uses this form.
        /// </summary>
        public static List<ArtikelVariantItem> GetVarianten(IDbConnection conn, IDbTransaction transaction, short manId, string artikelnummer, int auspraegungid)
        {
            var sql = "select * from ELBELORArtikelVarianten with (readuncommitted) where Mandant=@Mandant and Artikelnummer=@Artikelnummer and AuspraegungId = @AuspraegungId order by AuspraegungId";

            return conn.QueryWithUserFields<ArtikelVariantItem>(sql, new { Mandant = manId, Artikelnummer = artikelnummer, AuspraegungId = auspraegungid }, transaction).ToList();
        }
        /// <summary>
        /// Reads the EAN rows of one article variant; the table names its article column Artikel,
        /// so the Artikelnummer parameter is bound to that column.
        /// </summary>
        public static List<ArtikelEanItem> GetArtikelEan(IDbConnection conn, IDbTransaction transaction, short manId, string artikelnummer, int auspraegungid)
        {
            var sql = "select * from abaArtikelEAN with (readuncommitted) where Mandant=@Mandant and Artikel=@Artikelnummer and AuspraegungId = @AuspraegungId order by AuspraegungId";

            return conn.QueryWithUserFields<ArtikelEanItem>(sql, new { Mandant = manId, Artikelnummer = artikelnummer, AuspraegungId = auspraegungid }, transaction).ToList();
        }

        /// <summary>
        /// Builds the article query step by step: the client filter and the Aktiv condition are
        /// always present, and the range and group filters are added only when their inputs are
        /// given.
        /// </summary>
        public static List<ArtikelItem> GetList(IDbConnection conn, IDbTransaction transaction, short manId, string artikelnummerVon, string artikelnummerBis, int auspraegungid, string artikelgruppeSelect, string artikelgruppeVon, string artikelgruppeBis)
        {
            var sql = new StringBuilder();
            sql.Append("select * from ELBELORArtikel with (readuncommitted)");
            sql.Append(" where Mandant = @Mandant");

            // A range is applied only when both bounds are non-blank; for example Von "1000" with
            // an empty Bis adds no article number condition at all, not an open-ended range.
            if (!string.IsNullOrWhiteSpace(artikelnummerVon) && !string.IsNullOrWhiteSpace(artikelnummerBis))
                sql.Append(" and Artikelnummer>=@ArtikelnummerVon and Artikelnummer<=@ArtikelnummerBis ");

            if (!string.IsNullOrWhiteSpace(artikelgruppeVon) && !string.IsNullOrWhiteSpace(artikelgruppeBis))
                sql.Append(" and Artikelgruppe>=@ArtikelgruppeVon and Artikelgruppe<=@ArtikelgruppeBis ");

            // The caller's text is placed verbatim as a condition of the subquery over
            // ELBELORArtikelgruppen, so it must be a valid SQL predicate on that table's columns.
            if (!string.IsNullOrWhiteSpace(artikelgruppeSelect))
                sql.Append(" and artikelgruppe IN(Select Artikelgruppe from ELBELORArtikelgruppen WHERE Mandant = @Mandant AND " + artikelgruppeSelect + ")");
            
            // Only rows with Aktiv = -1 are returned, whatever other filters apply.
            sql.Append(" and Aktiv=-1 ");

            var param = new
            {
                Mandant = manId,
                ArtikelnummerVon = artikelnummerVon,
                ArtikelnummerBis = artikelnummerBis,
                ArtikelgruppeVon = artikelgruppeVon,
                ArtikelgruppeBis = artikelgruppeBis
            };

            var result = conn.QueryWithUserFields<ArtikelItem>(sql.ToString(), param, transaction).ToList();
            if (result == null)
                return null;

            // Each article's variant and EAN lists are restricted to the same auspraegungid passed
            // in, so an article with no row for that variant is still returned, with empty lists.
            result.ForEach(p => p.Varianten = ArtikelData.GetVarianten(conn, transaction, manId, p.Artikelnummer, auspraegungid));
            result.ForEach(p => p.ArtikelEan = ArtikelData.GetArtikelEan(conn, transaction, manId, p.Artikelnummer, auspraegungid));

            return result;
        }
    }
}
