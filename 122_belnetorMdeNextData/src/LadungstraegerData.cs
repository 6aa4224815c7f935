/*
 * Returns the load carriers of one Mandant. On SQL Server only rows with Aktiv and IstMDE both -1
 * are kept; other engines get every row of the Mandant.
 */
using System.Collections.Generic;
using System.Data;
using System.Linq;
using belnetor.Extensions.Data;
using Dapper;

namespace belnetor.Mde.Next.Data
{
    public static class LadungstraegerData
    {
        public static IEnumerable<LadungstraegerItem> Get(IDbConnection conn, IDbTransaction trans, short manId)
        {
            var sql = "select * from abaLadungstraeger where Mandant = @manId";
            if(conn.DBEngine () == DatabaseEngine.SqlServer) sql += " and Aktiv = -1 and IstMDE = -1";
            return conn.Query<LadungstraegerItem>(sql, new { manId = manId }, trans);
        }
    }
}
