/*
 * Loads the reference rows of one MDE document and attaches their batches, serial numbers and
 * pallets. Each child table is read once for the whole document and split up in memory using the
 * reference's key fields. MdeBelegPositionenData.Get then assigns the finished references to
 * positions.
 */
using System.Collections.Generic;
using System.Data;
using System.Linq;
using Dapper;

namespace belnetor.Mde.Next.Data {
  public static class MdeBelegePositionenReferenzData {
    public const string TableBelegePositionenReferenz = "abaMdeBelegePositionenReferenz";
    private const string _clause = "Mandant = @Mandant and SessionId = @SessionID and MachineID = @MachineID and MdeBelID = @MdeBelID";

    public static IEnumerable<MdeBelegPositionReferenz> Get(IDbConnection conn, IDbTransaction trans,
      short manId, int sessionId, string machineId, long mdeBelId) {
      var sql = "select * from " + TableBelegePositionenReferenz + " where " + _clause;
      var query = conn.Query<MdeBelegPositionReferenz>(sql, new { Mandant = manId, SessionID = sessionId, MachineID = machineId, MdeBelID = mdeBelId }, trans);

      // Each of these calls also loads its own children (batch analyses, pallet collis), so four
      // further queries run for one document.
      var chargen = MdeBelegePositionenReferenzChData.Get(conn, trans, manId, sessionId, machineId, mdeBelId);
      var serien = MdeBelegePositionenReferenzSnData.Get(conn, trans, manId, sessionId, machineId, mdeBelId);
      var paletten = MdeBelegePositionenReferenzPalData.Get(conn, trans, manId, sessionId, machineId, mdeBelId);
      foreach (var r in query) {
        // A child belongs to a reference when the position id, reference position id and reference
        // sub-position id all match. References without children get empty lists.
        r.Chargen = chargen.Where(c => c.MdeBelPosID == r.MdeBelPosID && c.ReferenzBelPosID == r.ReferenzBelPosID && c.ReferenzBelPosStID == r.ReferenzBelPosStID).ToList();
        // Only the batches get a Parent link back to their reference here. Serial numbers and
        // pallets do not.
        r.Chargen.ForEach(c => c.Parent = r);
        r.Serien = serien.Where(s => s.MdeBelPosID == r.MdeBelPosID && s.ReferenzBelPosID == r.ReferenzBelPosID && s.ReferenzBelPosStID == r.ReferenzBelPosStID).ToList();
        r.Paletten = paletten.Where(p => p.MdeBelPosID == r.MdeBelPosID && p.ReferenzBelPosID == r.ReferenzBelPosID && p.ReferenzBelPosStID == r.ReferenzBelPosStID).ToList();
      }

      return query;
    }
  }
}
