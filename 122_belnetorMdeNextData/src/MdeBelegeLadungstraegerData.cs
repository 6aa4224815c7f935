/*
 * Loads every load-carrier row of one MDE document, filtered by tenant, session, machine and
 * document id. The rows are returned as Dapper maps them.
 */
using System.Collections.Generic;
using System.Data;
using Dapper;

namespace belnetor.Mde.Next.Data {
  public static class MdeBelegeLadungstraegerData {
    public const string TableBelegeLadungstraeger = "abaMdeBelegeLadungstraeger";
    private const string _clause = "Mandant = @Mandant and SessionId = @SessionID and MachineID = @MachineID and MdeBelID = @MdeBelID";

    public static IEnumerable<MdeBelegLadungstraeger> Get(IDbConnection conn, IDbTransaction trans,
      short manId, int sessionId, string machineId, long mdeBelId) {
      // The table name and filter are written out here. The parameter names must match the
      // property names of the anonymous object below.
      var sql = @"select * from abaMdeBelegeLadungstraeger where Mandant = @Mandant and SessionId = @SessionID and MachineID = @MachineID and MdeBelID = @MdeBelID";
      var query = conn.Query<MdeBelegLadungstraeger>(sql, new { Mandant = manId, SessionID = sessionId, MachineID = machineId, MdeBelID = mdeBelId }, trans);

      return query;
    }
  }
}
