/*
 * Loads every colli row belonging to pallets of one MDE document, filtered by tenant, session,
 * machine and document id. MdeBelegePositionenReferenzPalData.Get distributes them to their
 * pallets.
 */
using System.Collections.Generic;
using System.Data;
using Dapper;

namespace belnetor.Mde.Next.Data {
  public static class MdeBelegePositionenReferenzPalCollisData {
    public const string TableBelegePositionenReferenzPalCollis = "abaMdeBelegePositionenReferenzPalCollis";
    private const string _clause = "Mandant = @Mandant and SessionId = @SessionID and MachineID = @MachineID and MdeBelID = @MdeBelID";

    public static IEnumerable<MdeBelegPositionReferenzPalColli> Get(IDbConnection conn, IDbTransaction trans,
      short manId, int sessionId, string machineId, long mdeBelId) {
      var sql = "select * from " + TableBelegePositionenReferenzPalCollis + " where " + _clause;
      // Rows for all pallets of the document come back together, in database order.
      var query = conn.Query<MdeBelegPositionReferenzPalColli>(sql, new { Mandant = manId, SessionID = sessionId, MachineID = machineId, MdeBelID = mdeBelId }, trans);

      return query;
    }
  }
}
