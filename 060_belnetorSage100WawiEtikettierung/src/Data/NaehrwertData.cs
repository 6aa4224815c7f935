/*
 * Reads nutrition data for one client: the full list of nutrient definitions, one nutrient by Id,
 * the nutrient rows of one article variant, and the ingredient row of one article variant in one
 * language. Every read uses readuncommitted hints and the caller's transaction.
 */
namespace belnetor.Sage100.Wawi.Etikettierung.Data
{
    using belnetor.Sage100.Wawi.Etikettierung.Entities;
    using Dapper;
    using System.Collections.Generic;
    using System.Data;
    using System.Linq;
    using belnetor.Shared.Data;

    public static class NaehrwertData
    {
        public static List<NaehrwertItem> GetNaehrwerte(IDbConnection conn, IDbTransaction transaction, short manId)
        {
            var sql = "select * from abaNaehrwerte with (readuncommitted) where Mandant=@Mandant";

            return conn.QueryWithUserFields<NaehrwertItem>(sql, new { Mandant = manId}, transaction).ToList();
        }

        public static NaehrwertItem GetNaehrwertItem(IDbConnection conn, IDbTransaction transaction, short manId, int id)
        {
            var sql = "select * from abaNaehrwerte with (readuncommitted) where Mandant=@Mandant and Id=@Id";

            // Returns the first matching row, or the type's default when the Id does not exist for
            // this client.
            return conn.QueryWithUserFields<NaehrwertItem>(sql, new { Mandant = manId, Id = id }, transaction).FirstOrDefault();
        }

        /// <summary>
        /// Returns all nutrient rows of the article variant, or an empty list when the variant has
        /// none.
        /// </summary>
        public static List<NaehrwertArtikelItem> GetNaehrwerteArtikel(IDbConnection conn, IDbTransaction transaction, short manId, string artikelnummer, int auspraegungId)
        {
            var sql = "select * from abaNaehrwerteArtikel with (readuncommitted) where Mandant=@Mandant and Artikelnummer=@Artikelnummer and AuspraegungId=@AuspraegungId ";

            return conn.QueryWithUserFields<NaehrwertArtikelItem>(sql, new { Mandant = manId, Artikelnummer = artikelnummer, AuspraegungId = auspraegungId }, transaction).ToList();
        }

        /// <summary>
        /// The language defaults to "D"; only the first matching row is returned, or the default
        /// when none exists for that language.
        /// </summary>
        public static ZutatenArtikelItem GetZutatenArtikel(IDbConnection conn, IDbTransaction transaction, short manId, string artikelnummer, int auspraegungId, string sprache = "D")
        {
            var sql = "select * from abaZutatenArtikel with (readuncommitted) where Mandant=@Mandant and Artikelnummer=@Artikelnummer and AuspraegungId=@AuspraegungId and Sprache=@Sprache ";

            return conn.QueryWithUserFields<ZutatenArtikelItem>(sql, new { Mandant = manId, Artikelnummer = artikelnummer, AuspraegungId = auspraegungId, Sprache = sprache }, transaction).FirstOrDefault();
        }
    }
}
