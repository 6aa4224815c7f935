/*
 * Loads the batch rows for the references of one MDE document and gives each batch its analyses.
 * Both tables are read once for the whole document. The analyses are then split up in memory, and
 * MdeBelegePositionenReferenzData.Get uses the result.
 */
using System.Collections.Generic;
using System.Data;
using System.Linq;
using belnetor.Extensions.Data;
using Dapper;

namespace belnetor.Mde.Next.Data {
  public static class MdeBelegePositionenReferenzChData {
    public const string TableBelegePositionenReferenzCh = "abaMdeBelegePositionenReferenzCh";
    private const string _clause = "Mandant = @Mandant and SessionId = @SessionID and MachineID = @MachineID and MdeBelID = @MdeBelID";

    public static IEnumerable<MdeBelegPositionReferenzCh> Get(IDbConnection conn, IDbTransaction trans,
      short manId, int sessionId, string machineId, long mdeBelId) {
      var sql = "select * from " + TableBelegePositionenReferenzCh + " with (readuncommitted) where " + _clause;

      if (conn.DBEngine() == DatabaseEngine.Sqlite) {
        sql = sql.Replace("with (readuncommitted)", "");
      }

      var query = conn.Query<MdeBelegPositionReferenzCh>(sql, new { Mandant = manId, SessionID = sessionId, MachineID = machineId, MdeBelID = mdeBelId }, trans);
      // One query serves every batch of the document, instead of one query per batch.
      var analysen = MdeBelegePositionenReferenzChAnalysenData.Get(conn, trans, manId, sessionId, machineId, mdeBelId);
      foreach (var ch in query) {
        // An analysis belongs to a batch only when the batch id, position id and reference
        // position id all match. A batch with no matching analyses gets an empty list, not null.
        ch.Analysen = analysen.Where(c => c.MdeBelPosChID == ch.MdeBelPosChID && c.MdeBelPosID == ch.MdeBelPosID && c.ReferenzBelPosID == ch.ReferenzBelPosID).ToList();
      }

      return query;
    }
  }
}
