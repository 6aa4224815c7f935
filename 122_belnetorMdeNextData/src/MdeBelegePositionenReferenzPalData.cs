/*
 * Loads the pallet rows for references of one MDE document and attaches their collis. Both tables
 * are read once for the document. Collis are then assigned to pallets in memory, and
 * MdeBelegePositionenReferenzData.Get uses the result.
 */
using System.Collections.Generic;
using System.Data;
using System.Linq;
using Dapper;

namespace belnetor.Mde.Next.Data {
  public static class MdeBelegePositionenReferenzPalData {
    public const string TableBelegePositionenReferenzPal = "abaMdeBelegePositionenReferenzPal";
    private const string _clause = "Mandant = @Mandant and SessionId = @SessionID and MachineID = @MachineID and MdeBelID = @MdeBelID";

    public static IEnumerable<MdeBelegPositionReferenzPal> Get(IDbConnection conn, IDbTransaction trans,
      short manId, int sessionId, string machineId, long mdeBelId) {
      var sql = "select * from " + TableBelegePositionenReferenzPal + " where " + _clause;
      var query = conn.Query<MdeBelegPositionReferenzPal>(sql, new { Mandant = manId, SessionID = sessionId, MachineID = machineId, MdeBelID = mdeBelId }, trans);

      // One query serves every pallet of the document.
      var collis = MdeBelegePositionenReferenzPalCollisData.Get(conn, trans, manId, sessionId, machineId, mdeBelId);
      foreach (var pal in query) {
        // A colli belongs to a pallet when the pallet id, position id and reference position id
        // all match. A pallet without matches gets an empty list.
        pal.Collies = collis.Where(c => c.MdeBelPosPalID == pal.MdeBelPosPalID && c.MdeBelPosID == pal.MdeBelPosID && c.ReferenzBelPosID == pal.ReferenzBelPosID).ToList();
      }

      return query;
    }
  }
}
