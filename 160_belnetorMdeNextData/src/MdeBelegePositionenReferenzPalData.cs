/*
 * Loads the pallet rows of one MDE document's references and attaches their colli rows. Pallets
 * and collis are each read once for the whole document and joined in memory. The reference loader
 * then splits the pallets per reference.
 */
using System.Collections.Generic;
using System.Data;
using System.Linq;
using Dapper;

namespace belnetor.MdeNext.Data
{
    public static class MdeBelegePositionenReferenzPalData
    {
        public const string TableBelegePositionenReferenzPal = "abaMdeBelegePositionenReferenzPal";
        private const string _clause = "Mandant = @Mandant and SessionId = @SessionID and MachineID = @MachineID and MdeBelID = @MdeBelID";

        public static IEnumerable<MdeBelegPositionReferenzPal> Get(IDbConnection conn, IDbTransaction trans, short manId, int sessionId, string machineId, long mdeBelId)
        {
            var sql = "select * from abaMdeBelegePositionenReferenzPal where Mandant = @Mandant and SessionId = @SessionID and MachineID = @MachineID and MdeBelID = @MdeBelID";
            // Buffered, so the Collies lists set below remain on the returned objects.
            var ret = conn.Query<MdeBelegPositionReferenzPal>(sql, new { Mandant = manId, SessionID = sessionId, MachineID = machineId, MdeBelID = mdeBelId }, trans, buffered: true);
            var collies = MdeBelegePositionenReferenzPalCollisData.Get(conn, trans, manId, sessionId, machineId, mdeBelId);

            foreach (var pal in ret)
            {
                // A colli belongs to a pallet when the pallet, position and reference position IDs
                // all match.
                pal.Collies = collies.Where(c => c.MdeBelPosPalID == pal.MdeBelPosPalID && c.MdeBelPosID == pal.MdeBelPosID && c.ReferenzBelPosID == pal.ReferenzBelPosID).ToList();
            }

            return ret;
        }
    }
}
