/*
 * Loads every position load-carrier row of one MDE document, filtered by tenant, session, machine
 * and document id. MdeBelegPositionenData.Get calls it once per document and assigns the rows to
 * positions by MdeBelPosID.
 */
using System.Collections.Generic;
using System.Data;
using belnetor.Extensions.Data;
using Dapper;

namespace belnetor.Mde.Next.Data {
  public static class MdeBelegePositionenLadungstraegerData {
    public const string TableBelegePositionenLadungstraeger = "abaMdeBelegePositionenLadungstraeger";
    private const string _clause = "Mandant = @Mandant and SessionId = @SessionID and MachineID = @MachineID and MdeBelID = @MdeBelID";


    public static IEnumerable<MdeBelegPositionLadungstraeger> Get(IDbConnection conn, IDbTransaction trans,
      short manId, int sessionId, string machineId, long mdeBelId) {
      
      var sql = "select * from " + TableBelegePositionenLadungstraeger + " where " + _clause;
      // Returns rows for all positions of the document. Sorting them out per position is left to
      // the caller.
      var query = conn.Query<MdeBelegPositionLadungstraeger>(sql, new { Mandant = manId, SessionID = sessionId, MachineID = machineId, MdeBelID = mdeBelId }, trans);

      return query;
    }
  }
}
