/*
 * Fetches ELBELORSammelmappen rows of type 2 for one article number and variant id, adjusting the
 * SQL text for SQLite.
 */
using System.Collections.Generic;
using System.Data;
using belnetor.Extensions.Data;
using Dapper;

namespace belnetor.Mde.Next.Data
{
    public static class SammelmappeDaten
    {
        public static IEnumerable<SammelmappeItem> GetForArtikel(IDbConnection conn, IDbTransaction trans, short manId,
            string artikelnummer, int auspraegungId)
        {
            // A null Schluessel2 counts as '0', so variant id 0 also matches rows with no second
            // key. The id is cast to text because it is compared with a string column.
            var sql = "select * from ELBELORSammelmappen " +
                      "where Mandant = @manId and typ = 2 and Schluessel = @artikelnummer " +
                      "and isnull(Schluessel2, '0') = cast(@auspraegungId as varchar(5))";
            // SQLite has no two-argument isnull function, so every "isnull(" is rewritten to its
            // ifnull equivalent.
            if (conn.DBEngine() == DatabaseEngine.Sqlite)
                sql = sql.Replace("isnull(", "ifnull(");

            return conn.Query<SammelmappeItem>(
                sql,
                new { manId, artikelnummer, auspraegungId }, trans);
        }
    }
}
