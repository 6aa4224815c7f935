/*
 * Finds the one remaining-shelf-life rule that best fits a customer and an article. First it looks
 * up the customer's group. Then it picks the top row among rules whose customer, customer group,
 * article and article group are each null, '*' or equal to the given value. The same SQL is
 * rewritten for SQLite.
 */
using System.Data;
using Dapper;
using belnetor.Extensions.Data;

namespace belnetor.Mde.Next.Data
{
    public static class ArtikelKundenRestlaufzeitData
    {
        public static ArtikelKundenRestlaufzeitenItem Get(IDbConnection conn, IDbTransaction trans, short manId, string kto, string artikel, string artikelgruppe)
        {
            var sql = "select gruppe from ELBELORKontokorrent where Mandant = @manId and Kto = @kto";
            // If the account has no row the group is null. The comparison with Kundengruppe is
            // then never true, so only wildcard group rules can match.
            var gruppe = conn.ExecuteScalar<string>(sql, new { manId, kto }, trans);

            // Descending order ranks the article number first, then article group, customer and
            // customer group. A specific value sorts above '*' and null under the usual
            // collations. So a rule for article A with customer '*' wins over one with article '*'
            // and customer K.
            sql = @"select top 1 * from abaArtikelKundenRestlaufzeiten r with(readuncommitted)
  where r.Mandant = @manId
  and (isnull(r.Kundennummer, '*') = '*' or r.Kundennummer = @kto)
  and (isnull(r.Kundengruppe, '*') = '*' or r.Kundengruppe = @ktogruppe)
  and (isnull(r.Artikelnummer, '*') = '*' or r.Artikelnummer = @artikel)
  and (isnull(r.Artikelgruppe, '*') = '*' or r.Artikelgruppe = @artikelgruppe)
  order by r.Artikelnummer desc, r.Artikelgruppe desc, r.Kundennummer desc, r.Kundengruppe desc";

            // SQLite lacks top, isnull and table hints, so these are swapped for limit 1 and
            // ifnull, and the hint is removed.
            if (conn.DBEngine() == DatabaseEngine.Sqlite)
            {
                sql = sql.Replace("select top 1", "select");
                sql = sql.Replace("isnull(", "ifnull(");
                sql = sql.Replace("with(readuncommitted)", "");
                sql += " limit 1";
            }
            return conn.QueryFirstOrDefault<ArtikelKundenRestlaufzeitenItem>(sql, new { manId, kto, ktogruppe = gruppe, artikel, artikelgruppe }, trans);
        }

    }
}
