/*
 * Reads every serial-number row of one MDE document in a single buffered query. The reference
 * loader assigns them to references by MdeBelPosID, ReferenzBelPosID and ReferenzBelPosStID, so
 * this method does no per-reference filtering.
 */
using System.Collections.Generic;
using System.Data;
using Dapper;

namespace belnetor.MdeNext.Data
{
    public static class MdeBelegePositionenReferenzSnData
    {
        public const string TableBelegePositionenReferenzSn = "abaMdeBelegePositionenReferenzSn";
        private const string _clause = "Mandant = @Mandant and SessionId = @SessionID and MachineID = @MachineID and MdeBelID = @MdeBelID";

        public static IEnumerable<MdeBelegPositionReferenzSn> Get(IDbConnection conn, IDbTransaction trans, short manId, int sessionId, string machineId, long mdeBelId)
        {
            // No table hint is used, so the text needs no rewrite for VSql.
            var sql = "select * from abaMdeBelegePositionenReferenzSn where Mandant = @Mandant and SessionId = @SessionID and MachineID = @MachineID and MdeBelID = @MdeBelID";
            return conn.Query<MdeBelegPositionReferenzSn>(sql, new { Mandant = manId, SessionID = sessionId, MachineID = machineId, MdeBelID = mdeBelId }, trans, buffered: true);
        }
    }
}
