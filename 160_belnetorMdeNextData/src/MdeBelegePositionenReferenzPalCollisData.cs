/*
 * Reads all colli rows belonging to the pallets of one MDE document in one query. The pallet
 * loader assigns them to pallets by MdeBelPosPalID, MdeBelPosID and ReferenzBelPosID, so no
 * filtering by pallet happens here.
 */
using System.Collections.Generic;
using System.Data;
using Dapper;

namespace belnetor.MdeNext.Data
{
    public static class MdeBelegePositionenReferenzPalCollisData
    {
        public const string TableBelegePositionenReferenzPalCollis = "abaMdeBelegePositionenReferenzPalCollis";
        private const string _clause = "Mandant = @Mandant and SessionId = @SessionID and MachineID = @MachineID and MdeBelID = @MdeBelID";

        public static IEnumerable<MdeBelegPositionReferenzPalColli> Get(IDbConnection conn, IDbTransaction trans, short manId, int sessionId, string machineId, long mdeBelId)
        {
            // Rows are selected only by the document key shared with the other reference tables.
            var sql = "select * from abaMdeBelegePositionenReferenzPalCollis where Mandant = @Mandant and SessionId = @SessionID and MachineID = @MachineID and MdeBelID = @MdeBelID";
            return conn.Query<MdeBelegPositionReferenzPalColli>(sql, new { Mandant = manId, SessionID = sessionId, MachineID = machineId, MdeBelID = mdeBelId }, trans);
        }
    }
}
