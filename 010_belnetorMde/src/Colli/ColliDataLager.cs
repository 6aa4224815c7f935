/*
 * Reads and inserts the colli rows of one stock booking in abaLagerBelegePositionenCollis. Get
 * filters by client and BuchungsId and returns the rows in Id order. Insert takes its statement
 * from SqlBuilder and runs it on the caller's transaction.
 */
using Dapper;
using System.Collections.Generic;
using System.Data;
using belnetor.Shared.Data;

namespace belnetor.Mde.Colli
{
    public static class ColliDataLager
    {
        public static IEnumerable<ColliItemLager> Get(IDbConnection conn, IDbTransaction trans, short manId, int buchungsId)
        {
            string sql = "select * from abaLagerBelegePositionenCollis where Mandant = @manId and BuchungsId = @buchungsId order by Id";
            // The query is deferred unless Dapper buffers it, so an empty result gives an empty
            // sequence, not null.
            return conn.Query<ColliItemLager>(sql, new { manId = manId, buchungsId = buchungsId }, trans);
        }

        public static void Insert(IDbConnection conn, IDbTransaction trans, ColliItemLager item)
        {
            string statement = SqlBuilder.GetSqlInsertString<ColliItemLager>(
                conn, trans, "abaLagerBelegePositionenCollis", null, "ID");
            conn.Execute(statement, item, trans);
        }
    }
}
