/*
 * Returns the load carriers of one Mandant: on SQL Server only those flagged active and for MDE
 * use (-1), on other engines every row of the Mandant.
 */
using belnetor.Data;
using Dapper;
using System.Data;

namespace belnetor.MdeNext.Data
{
    public static class LadungstraegerData
    {
        public static IEnumerable<LadungstraegerItem> Get(IDbConnection conn, IDbTransaction trans, short manId)
        {
            var sql = @"select * from abaLadungstraeger where Mandant = @manId";

            if (conn.DBEngine() == DatabaseEngine.SqlServer)
            {
                sql += " and Aktiv = -1 and IstMDE = -1";
            }

            return conn.Query<LadungstraegerItem>(sql, new { manId }, trans, buffered: true);
        }
    }
}
