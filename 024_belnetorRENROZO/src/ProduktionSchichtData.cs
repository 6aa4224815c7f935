/*
 * Reads and writes production shifts and finds the production orders whose pallets were booked to
 * a shift. Reads use READUNCOMMITTED, so they take no shared locks and may see rows from
 * uncommitted transactions.
 */
using System;
using System.Data;
using System.Linq;
using Dapper;

namespace belnetor.RENROZO
{
    public static class ProduktionSchichtData
    {
        public const string ProduktionSchichtTable = "abaProduktionSchichten";
        public const string ProduktionSchichtTan = "abaSchicht";

        public static ProduktionSchichtItem Get(IDbConnection conn, IDbTransaction trans, short manId, DateTime herstellungsdatum)
        {
            // Picks the latest shift that began at or before herstellungsdatum, so a time during a
            // shift finds that shift. Returns null if the mandant has no earlier shift.
            var sql = "SELECT TOP 1 * FROM abaProduktionSchichten WITH(ReadUncommitted) where Mandant = @Mandant and Beginn <= @Begin order by Beginn desc";

            var item = conn.QueryFirstOrDefault<ProduktionSchichtItem>(sql, new { Mandant = manId, Begin = herstellungsdatum }, trans);

            return item;
        }

        public static System.Collections.Generic.List<int> GetFertigungsauftraege(IDbConnection conn, IDbTransaction trans, short manId, int schichtId)
        {
            var sql = "select distinct p.ProdAuftragNr from abaPaletten p with (readuncommitted) where p.Mandant = @Mandant and p.SchichtID = @schichtId";

            return conn.Query<int>(sql, new { Mandant = manId, schichtId }, trans).ToList();
        }

        public static void Save(IDbConnection conn, IDbTransaction trans, ProduktionSchichtItem item)
        {
            // A plain insert with no identity query, and the statement is rebuilt on every call.
            var sql = belnetor.Shared.Data.SqlBuilder.GetSqlInsertString(new ProduktionSchichtItem(), ProduktionSchichtTable, null, null);

            conn.Execute(sql, item, trans);
        }
    }
}
