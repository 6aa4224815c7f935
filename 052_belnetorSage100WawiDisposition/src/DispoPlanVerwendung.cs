/*
 * Runs one stored procedure that gathers where an article variant is used at a location, inside
 * the caller's open transaction.
 */
using Dapper;
using System.Data;

namespace belnetor.Sage100.Wawi.Disposition
{
    public static class DispoPlanVerwendung
    {
        public static void PrepareData(IDbConnection conn, IDbTransaction trans, short manId, int connId,
            string artikelnummer, int auspraegungId, string standort)
        {
            var sql =
                "exec abaProcDisArtikelVerwendungAll @connId, @mandant, @artikelnummer, @auspraegungId, @standort";

            var param = new
            {
                mandant = manId,
                connId,
                artikelnummer,
                auspraegungId,
                standort
            };

            // Parameters bind by name, so standort being last in this call needs no reordering in
            // the object. manId reaches @mandant, and timeout 0 means no limit for SqlClient.
            conn.Execute(sql, param, trans, 0);
            
        }
    }
}
