/*
 * Runs one stored procedure that prepares an article variant at a location for display, inside the
 * caller's open transaction.
 */
using System.Data;
using Dapper;

namespace belnetor.Sage100.Wawi.Disposition
{
    public static class DispoGraphData
    {
        public static void PrepareData(IDbConnection conn, IDbTransaction trans, short manId, int connId,
            string artikelnummer, int auspraegungId, string standort)
        {
            var sql =
                "exec abaProcDisPrepareArtikelForUI @connId, @mandant, @standort, @artikelnummer, @auspraegungId";

            var param = new
            {
                mandant = manId,
                connId,
                standort,
                artikelnummer,
                auspraegungId
            };

            // Dapper binds parameters by name, so the property order need not match the call, and
            // manId reaches @mandant. A timeout of 0 means no time limit for providers such as
            // SqlClient.
            conn.Execute(sql, param, trans, 0);
            
        }
    }
}
