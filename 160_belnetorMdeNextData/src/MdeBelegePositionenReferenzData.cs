/*
 * Loads the references of one MDE document with their batches, serial numbers and pallets. Each of
 * the four tables is read once for the document. The rows are then matched in memory to their
 * reference by MdeBelPosID, ReferenzBelPosID and ReferenzBelPosStID. The positions loader in turn
 * splits the returned references per position.
 */
using System.Collections.Generic;
using System.Data;
using System.Linq;
using Dapper;

namespace belnetor.MdeNext.Data
{
    public static class MdeBelegePositionenReferenzData
    {
        public const string TableBelegePositionenReferenz = "abaMdeBelegePositionenReferenz";
        private const string _clause = "Mandant = @Mandant and SessionId = @SessionID and MachineID = @MachineID and MdeBelID = @MdeBelID";

        public static IEnumerable<MdeBelegPositionReferenz> Get(IDbConnection conn, IDbTransaction trans, short manId, int sessionId, string machineId, long mdeBelId)
        {
            var sql = "select * from abaMdeBelegePositionenReferenz where Mandant = @Mandant and SessionId = @SessionID and MachineID = @MachineID and MdeBelID = @MdeBelID";
            // Buffered, so the lists assigned in the loop stay on the returned objects.
            var referenzen = conn.Query<MdeBelegPositionReferenz>(sql, new { Mandant = manId, SessionID = sessionId, MachineID = machineId, MdeBelID = mdeBelId }, trans, buffered: true);
            var chargen = MdeBelegePositionenReferenzChData.Get(conn, trans, manId, sessionId, machineId, mdeBelId);
            var serien = MdeBelegePositionenReferenzSnData.Get(conn, trans, manId, sessionId, machineId, mdeBelId);
            var paletten = MdeBelegePositionenReferenzPalData.Get(conn, trans, manId, sessionId, machineId, mdeBelId);

            foreach (var referenz in referenzen)
            {
                // A child must match on all three keys, so two references of one position that
                // differ only in ReferenzBelPosStID get separate lists.
                referenz.Chargen = chargen.Where(c => c.MdeBelPosID == referenz.MdeBelPosID && c.ReferenzBelPosID == referenz.ReferenzBelPosID && c.ReferenzBelPosStID == referenz.ReferenzBelPosStID).ToList();
                // Only batches receive a back link to their reference.
                referenz.Chargen.ForEach(c => c.Parent = referenz);

                referenz.Serien = serien.Where(s => s.MdeBelPosID == referenz.MdeBelPosID && s.ReferenzBelPosID == referenz.ReferenzBelPosID && s.ReferenzBelPosStID == referenz.ReferenzBelPosStID).ToList();
                referenz.Paletten = paletten.Where(p => p.MdeBelPosID == referenz.MdeBelPosID && p.ReferenzBelPosID == referenz.ReferenzBelPosID && p.ReferenzBelPosStID == referenz.ReferenzBelPosStID).ToList();
            }

            return referenzen;
        }
    }
}
