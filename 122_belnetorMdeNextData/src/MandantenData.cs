/*
 * Reads Mandant properties from ELBELORMandanten: either all rows of a Mandant ordered by
 * Eigenschaft, or the single row for one Eigenschaft.
 */
using System.Data;
using belnetor.Extensions.Data;
using Dapper;
using System.Collections.Generic;
using System.Linq;

namespace belnetor.Mde.Next.Data
{
    public static class MandantenData
    {
        public static IEnumerable<MandantenItem> Get(IDbConnection conn, IDbTransaction trans, short manId)
        {
            var sql = "Select * from ELBELORMandanten where Mandant = @Mandant order by Eigenschaft";
            var result = conn.Query<MandantenItem>(sql, new { Mandant = manId }, trans);
            return result;
        }

        public static MandantenItem Get(IDbConnection conn, IDbTransaction trans, short manId, int eigenschaft)
        {
            var sql = "Select * from ELBELORMandanten where Mandant = @Mandant and Eigenschaft = @eigenschaft";
            // Returns null when the Mandant has no row for that Eigenschaft.
            return conn.QueryFirstOrDefault<MandantenItem>(sql, new { Mandant = manId, eigenschaft = eigenschaft }, trans);
        }
    }
}
