/*
 * Reads and inserts the colli rows of one document position. Both methods pick the table from
 * erfassungsart: 4000 selects the Vk table and any other value selects the Ek table. Get filters
 * by client, document, position and sub-position and returns the rows in Id order. Insert takes
 * its statement from SqlBuilder and runs it on the caller's transaction.
 */
using Dapper;
using System.Collections.Generic;
using System.Data;
using belnetor.Shared.Data;

namespace belnetor.Mde.Colli
{
    public static class ColliDataAbf
    {
        public static IEnumerable<ColliItemAbf> Get(IDbConnection conn, IDbTransaction trans, short manId,
            int belId, int belPosId, int belPosStId, short erfassungsart)
        {
            // For example, erfassungsart 4000 reads abaVkBelegePositionenCollis, while 3000 or 0
            // reads abaEkBelegePositionenCollis.
            string tableName = erfassungsart == 4000 ? "abaVkBelegePositionenCollis" : "abaEkBelegePositionenCollis";
            string sql = "select * from " + tableName + " where Mandant = @manId and BelId = @belId " +
                         "and BelPosId = @belPosId and BelPosStId = @belPosStId order by Id";

            // Only the table name is concatenated into the SQL; all key values are bound as Dapper
            // parameters and mapped to ColliItemAbf by column name.
            return conn.Query<ColliItemAbf>(sql, new { manId = manId, belId = belId, belPosId = belPosId,
                belPosStId = belPosStId }, trans);
        }

        public static void Insert(IDbConnection conn, IDbTransaction trans, ColliItemAbf item, short erfassungsart)
        {
            string tableName = erfassungsart == 4000 ? "abaVkBelegePositionenCollis" : "abaEkBelegePositionenCollis";
            string statement = SqlBuilder.GetSqlInsertString<ColliItemAbf>(
                conn, trans, tableName, null, "ID");

            conn.Execute(statement, item, trans);
        }
    }
}
