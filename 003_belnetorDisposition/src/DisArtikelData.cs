/*
 * Reads, upserts and bulk-loads abaDisArtikel rows for one Mandant through Dapper on the caller's
 * connection and transaction. GetTemplate builds fresh article rows from two stored procedures,
 * and callers can write them back with BulkInsert. Save writes a single row by its three-part key.
 */
using System.Collections.Generic;
using System.Data;
using belnetor.Shared.Data;
using Dapper;

namespace belnetor.Disposition
{
    public static class DisArtikelData
    {
        public static IEnumerable<DisArtikel> Get(IDbConnection conn, IDbTransaction trans, short manId)
        {
            const string sql = "select * from abaDisArtikel where Mandant = @Mandant ";
            var items = conn.QueryWithUserFields<DisArtikel>(sql, new { Mandant = manId }, trans);
            return items;
        }

        /// <summary>
        /// Returns null when no row matches Mandant, Artikelnummer and AuspraegungID together.
        /// </summary>
        public static DisArtikel Get(IDbConnection conn, IDbTransaction trans, short manId, string artikelnummer, int auspraegungId)
        {
            const string sql = "select * from abaDisArtikel where Mandant = @Mandant and Artikelnummer = @artikelnummer and AuspraegungID = @auspraegungId";
            var item = conn.QueryWithUserFieldsFirstOrDefault<DisArtikel>(sql, new { Mandant = manId, artikelnummer, auspraegungId }, trans);
            return item;
        }

        public static void Save(IDbConnection conn, IDbTransaction trans, DisArtikel item)
        {
            // The where clause names the key columns, and its parameters are bound by name from
            // the matching properties of item.
            string sql = SqlBuilder.GetSqlUpsertString<DisArtikel>(conn, trans, "abaDisArtikel",
                "Mandant = @Mandant and Artikelnummer = @artikelnummer and AuspraegungID = @auspraegungId ");

            // A commandTimeout of 0 lets the command run without a time limit.
            conn.Execute(sql, item, trans, commandTimeout: 0);
        }

        public static IEnumerable<DisArtikel> GetTemplate(IDbConnection conn, IDbTransaction trans, short manId)
        {
            // Both procedures run in this order on the same transaction. The query is buffered, so
            // the result is a materialised list that callers can change and enumerate more than
            // once.
            conn.Execute("abaProcDisArtikelCalculateRestlaufzeitGewoehlich",
                         new {Mandant = manId},
                         trans,
                         commandTimeout: 0,
                         commandType: CommandType.StoredProcedure);

            return conn.Query<DisArtikel>("dbo.abaProcDisArtikelGetTemplate",
                                          new {Mandant = manId},
                                          trans,
                                          true,
                                          commandTimeout: 0,
                                          commandType: CommandType.StoredProcedure);
        }

        public static void BulkInsert(IDbConnection conn, IDbTransaction trans, IEnumerable<DisArtikel> items)
        {
            // Bulk copy works only on SqlClient, and a transaction of another type becomes null
            // through the as cast.
            var sqlConn = conn as System.Data.SqlClient.SqlConnection;
            if (sqlConn == null) throw new System.NotSupportedException("Only SqlConnection Supported");

            sqlConn.BulkInsert<DisArtikel>("abaDisArtikel", items, transaction: trans as System.Data.SqlClient.SqlTransaction);
        }
    }
}
