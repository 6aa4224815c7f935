/*
 * Reads the work step rows of one client from ELBELORPpsArbeitsgaenge, either all active ones or
 * those with the given numbers.
 */
using Dapper;
using System.Collections.Generic;
using System.Data;
using System.Linq;

namespace belnetor.MdeNext.Data
{
    public static class PpsArbeitsgaengeData
    {
        public static IEnumerable<PpsArbeitsgaengeItem> GetAll(IDbConnection conn, IDbTransaction trans, short manId)
        {
            // Only rows with Aktiv = -1 count as active.
            var sql = @"select * from ELBELORPpsArbeitsgaenge where Mandant = @manId and Aktiv = -1";

            return conn.Query<PpsArbeitsgaengeItem>(sql, param: new { manId }, transaction: trans);
        }

        public static IEnumerable<PpsArbeitsgaengeItem> Get(IDbConnection conn, IDbTransaction trans, short manId, string[] agNummern)
        {
            // Dapper expands @agNummern into one parameter per array element. This lookup has no
            // Aktiv filter, so inactive steps are returned too.
            var sql = @"select * from ELBELORPpsArbeitsgaenge where Mandant = @manId and Arbeitsgangnummer in @agNummern";

            return conn.Query<PpsArbeitsgaengeItem>(sql, param: new { manId, agNummern }, transaction: trans);
        }
    }
}
