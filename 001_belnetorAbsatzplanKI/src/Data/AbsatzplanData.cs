/*
 * Reads the plan numbers for one Mandant and plan type whose start and end dates enclose the
 * current day, using the transaction the caller passes in.
 */
using System.Collections.Generic;
using System.Data;
using Dapper;

namespace belnetor.AbsatzplanKI.Data
{
    #region Class: AbsatzplanData
    public static class AbsatzplanData
    {
        public static IEnumerable<string> GetOperativPlan(IDbConnection conn, IDbTransaction trans, short manId, short planart)
        {
            // The READUNCOMMITTED hint lets this read see rows that other transactions have not
            // yet committed.
            var sql = @"SELECT Plannummer FROM ELBELORArtikelplanung WITH(READUNCOMMITTED) WHERE Mandant = @Mandant AND Planart = @Planart AND CAST(PlanungStart AS date) <= GETDATE() AND CAST(PlanungEnde AS date) >= CAST(GETDATE() AS date)";
            return conn.Query<string>(sql, new { Mandant = manId, Planart = planart }, transaction: trans);
        }
    }
    #endregion
}
