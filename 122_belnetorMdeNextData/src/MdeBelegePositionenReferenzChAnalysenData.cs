/*
 * Loads the analysis rows for batches of one MDE document, filtered by tenant, session, machine
 * and document id. MdeBelegePositionenReferenzChData.Get calls it once and distributes the rows to
 * its batch records.
 */
using System.Collections.Generic;
using System.Data;
using belnetor.Extensions.Data;
using Dapper;

namespace belnetor.Mde.Next.Data {
  public static class MdeBelegePositionenReferenzChAnalysenData {
    public const string TableBelegePositionenReferenzChAnalysen = "abaMdeBelegePositionenReferenzChAnalysen";
    private const string _clause = "Mandant = @Mandant and SessionId = @SessionID and MachineID = @MachineID and MdeBelID = @MdeBelID";

    public static IEnumerable<MdeBelegPositionReferenzChAnalyse> Get(IDbConnection conn, IDbTransaction trans,
      short manId, int sessionId, string machineId, long mdeBelId) {
      // Reads without shared locks on SQL Server, so rows from uncommitted transactions can be
      // returned.
      var sql = "select * from " + TableBelegePositionenReferenzChAnalysen + " with (readuncommitted) where " + _clause;

      // SQLite does not accept this table hint, so it is removed before the query runs.
      if (conn.DBEngine() == DatabaseEngine.Sqlite)
        sql = sql.Replace("with (readuncommitted)", "");

      var query = conn.Query<MdeBelegPositionReferenzChAnalyse>(sql, new { Mandant = manId, SessionID = sessionId, MachineID = machineId, MdeBelID = mdeBelId }, trans);
      return query;
    }
  }
}
