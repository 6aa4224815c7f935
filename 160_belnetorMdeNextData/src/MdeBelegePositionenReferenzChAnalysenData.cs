/*
 * Reads all batch-analysis rows of one MDE document in a single query. The batch loader assigns
 * them to batches by MdeBelPosChID, MdeBelPosID and ReferenzBelPosID.
 */
using System.Collections.Generic;
using System.Data;
using belnetor.Data;
using Dapper;

namespace belnetor.MdeNext.Data
{
    public static class MdeBelegePositionenReferenzChAnalysenData
    {
        public const string TableBelegePositionenReferenzChAnalysen = "abaMdeBelegePositionenReferenzChAnalysen";
        private const string _clause = "Mandant = @Mandant and SessionId = @SessionID and MachineID = @MachineID and MdeBelID = @MdeBelID";

        public static IEnumerable<MdeBelegPositionReferenzChAnalyse> Get(IDbConnection conn, IDbTransaction trans, short manId, int sessionId, string machineId, long mdeBelId)
        {
            // The readuncommitted hint is T-SQL only, so for the VSql engine it is cut from the
            // text before the query runs.
            var sql = "select * from abaMdeBelegePositionenReferenzChAnalysen with (readuncommitted) where Mandant = @Mandant and SessionId = @SessionID and MachineID = @MachineID and MdeBelID = @MdeBelID";
            if (conn.DBEngine() == DatabaseEngine.VSql)
            {
                sql = sql.Replace("with (readuncommitted)", "");
            }
            return conn.Query<MdeBelegPositionReferenzChAnalyse>(sql, new { Mandant = manId, SessionID = sessionId, MachineID = machineId, MdeBelID = mdeBelId }, transaction: trans);
        }
    }
}
