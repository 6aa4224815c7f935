/*
 * Loads the batch rows of one MDE document's references and attaches each batch's analyses. Both
 * tables are read once for the whole document and matched in memory. The reference loader then
 * splits the batches per reference.
 */
using System.Collections.Generic;
using System.Data;
using System.Linq;
using belnetor.Data;
using Dapper;

namespace belnetor.MdeNext.Data
{
    public static class MdeBelegePositionenReferenzChData
    {
        public const string TableBelegePositionenReferenzCh = "abaMdeBelegePositionenReferenzCh";
        private const string _clause = "Mandant = @Mandant and SessionId = @SessionID and MachineID = @MachineID and MdeBelID = @MdeBelID";

        public static IEnumerable<MdeBelegPositionReferenzCh> Get(IDbConnection conn, IDbTransaction trans, short manId, int sessionId, string machineId, long mdeBelId)
        {
            var sql = "select * from abaMdeBelegePositionenReferenzCh with (readuncommitted) where Mandant = @Mandant and SessionId = @SessionID and MachineID = @MachineID and MdeBelID = @MdeBelID";
            if (conn.DBEngine() == DatabaseEngine.VSql)
            {
                sql = sql.Replace("with (readuncommitted)", "");
            }
            // buffered: true materialises the list, so the Analysen set below stay on the same
            // objects that are returned.
            var ret = conn.Query<MdeBelegPositionReferenzCh>(sql, new { Mandant = manId, SessionID = sessionId, MachineID = machineId, MdeBelID = mdeBelId }, trans, buffered: true);
            var analysen = MdeBelegePositionenReferenzChAnalysenData.Get(conn, trans, manId, sessionId, machineId, mdeBelId);

            foreach (var ch in ret)
            {
                // A batch takes the analyses whose batch, position and reference position IDs all
                // equal its own.
                ch.Analysen = analysen.Where(c => c.MdeBelPosChID == ch.MdeBelPosChID && c.MdeBelPosID == ch.MdeBelPosID && c.ReferenzBelPosID == ch.ReferenzBelPosID).ToList();
            }

            return ret;
        }
    }
}
