/*
 * Reads and inserts the colli rows of one production feedback in abaPpsBelegePositionenCollis. Get
 * filters by client and RueckmeldungId and returns the rows in Id order. Insert takes its
 * statement from SqlBuilder and runs it on the caller's transaction.
 */
using Dapper;
using System.Collections.Generic;
using System.Data;
using belnetor.Shared.Data;

namespace belnetor.Mde.Colli
{
    public static class ColliDataPps
    {
        public static IEnumerable<ColliItemPps> Get(IDbConnection conn, IDbTransaction trans, short manId, int rueckmeldungId)
        {
            string sql = "select * from abaPpsBelegePositionenCollis where Mandant = @manId and RueckmeldungId = @rueckmeldungId order by Id";
            // Rows for which no feedback matches give an empty sequence; the transaction argument
            // must belong to conn.
            return conn.Query<ColliItemPps>(sql, new { manId = manId, rueckmeldungId = rueckmeldungId }, trans);
        }

        public static void Insert(IDbConnection conn, IDbTransaction trans, ColliItemPps item)
        {
            string statement = SqlBuilder.GetSqlInsertString<ColliItemPps>(
                conn, trans, "abaPpsBelegePositionenCollis", null, "ID");
            conn.Execute(statement, item, trans);
        }
    }
}
