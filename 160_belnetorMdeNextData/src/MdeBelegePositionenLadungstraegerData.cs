/*
 * Reads every load-carrier row of one MDE document, identified by tenant, session, machine and
 * document ID, together with its user fields. The positions loader splits these rows per position
 * by MdeBelPosID, so no per-position query is made here.
 */
using System.Collections.Generic;
using System.Data;
using belnetor.Data;

namespace belnetor.MdeNext.Data
{
    public static class MdeBelegePositionenLadungstraegerData
    {
        public const string TableBelegePositionenLadungstraeger = "abaMdeBelegePositionenLadungstraeger";
        private const string _clause = "Mandant = @Mandant and SessionId = @SessionID and MachineID = @MachineID and MdeBelID = @MdeBelID";

        public static IEnumerable<MdeBelegPositionLadungstraeger> Get(IDbConnection conn, IDbTransaction trans, short manId, int sessionId, string machineId, long mdeBelId)
        {
            var sql = "select * from abaMdeBelegePositionenLadungstraeger where Mandant = @Mandant and SessionId = @SessionID and MachineID = @MachineID and MdeBelID = @MdeBelID";
            return conn.QueryWithUserFields<MdeBelegPositionLadungstraeger>(sql, new { Mandant = manId, SessionID = sessionId, MachineID = machineId, MdeBelID = mdeBelId }, trans);
        }
    }
}
