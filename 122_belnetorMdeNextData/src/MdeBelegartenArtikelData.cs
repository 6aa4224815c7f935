/*
 * Returns the active article rows of a Mandant for one document type (Kennzeichen). Rows stored
 * with Kennzeichen '*' are included for every kennzeichen passed in, and all rows are ordered by
 * Kennzeichen descending.
 */
using System.Data;
using belnetor.Extensions.Data;
using Dapper;
using System.Collections.Generic;
using System.Linq;

namespace belnetor.Mde.Next.Data
{
    public static class MdeBelegartenArtikelData
    {
        public static IEnumerable<MdeBelegartenArtikelItem> Get(IDbConnection conn, IDbTransaction trans, short manId, string kennzeichen)
        {
            var sql = "Select * from abaMdeBelegartenArtikel a where a.Aktiv = -1 and a.Mandant = @Mandant and a.Kennzeichen in (@Kennzeichen, '*') order by Kennzeichen desc";
            return conn.Query<MdeBelegartenArtikelItem>(sql, new { Mandant = manId, Kennzeichen = kennzeichen }, trans);
        }
    }
}
