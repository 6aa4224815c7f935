/*
 * Reads work-step rows of one Mandant through Dapper, which maps each column onto
 * PpsArbeitsgaengeItem by name.
 */
using System.Collections.Generic;
using System.Data;
using Dapper;

namespace belnetor.Mde.Next.Data
{
    public static class PpsArbeitsgaengeData
    {
        /// <summary>
        /// Only rows with Aktiv = -1 are returned.
        /// </summary>
        public static IEnumerable<PpsArbeitsgaengeItem> GetAll(IDbConnection conn, IDbTransaction trans, short manId)
        {
            var sql = "select * from ELBELORPpsArbeitsgaenge where Mandant = @manId and Aktiv = -1";
            return conn.Query<PpsArbeitsgaengeItem>(sql, new { manId }, trans);
        }

        /// <summary>
        /// Dapper expands the array into an IN list. This query has no Aktiv filter, so inactive
        /// steps are returned too when their number is requested.
        /// </summary>
        public static IEnumerable<PpsArbeitsgaengeItem> Get(IDbConnection conn, IDbTransaction trans, short manId, string[] agNummern)
        {
            var sql = "select * from ELBELORPpsArbeitsgaenge where Mandant = @manId and Arbeitsgangnummer in @agNummern";
            return conn.Query<PpsArbeitsgaengeItem>(sql, new { manId, agNummern }, trans);
        }
    }
}
