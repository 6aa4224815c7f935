/*
 * Loads every serial-number row for references of one MDE document, filtered by tenant, session,
 * machine and document id. MdeBelegePositionenReferenzData.Get assigns them to references.
 */
using System.Collections.Generic;
using System.Data;
using Dapper;

namespace belnetor.Mde.Next.Data {
  public static class MdeBelegePositionenReferenzSnData {
    public const string TableBelegePositionenReferenzSn = "abaMdeBelegePositionenReferenzSn";
    private const string _clause = "Mandant = @Mandant and SessionId = @SessionID and MachineID = @MachineID and MdeBelID = @MdeBelID";

    public static IEnumerable<MdeBelegPositionReferenzSn> Get(IDbConnection conn, IDbTransaction trans,
      short manId, int sessionId, string machineId, long mdeBelId) {
      var sql = "select * from " + TableBelegePositionenReferenzSn + " where " + _clause;
      // Rows for all references come back together. The caller matches them by position and
      // reference ids.
      var query = conn.Query<MdeBelegPositionReferenzSn>(sql, new { Mandant = manId, SessionID = sessionId, MachineID = machineId, MdeBelID = mdeBelId }, trans);

      return query;
    }
  }
}
