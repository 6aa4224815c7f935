/*
 * Reads, replaces, deletes and timestamps device rows in abaMdeGeraete, keyed by machine id and an
 * app name matched without regard to case. Every method lowercases the app name before binding it,
 * so it can be compared with LOWER(AppName) in the shared filter. All statements run on the
 * caller's connection and transaction.
 */
using System.Data;
using belnetor.Extensions.Data;
using Dapper;

namespace belnetor.Mde.Next.Data {
  public static class MdeGeraeteData {
    public const string TableGeraete = "abaMdeGeraete";
    private const string _clause = "MachineID = @MachineID and LOWER(AppName) = @AppName";

    public static MDEGeraeteItem Get(IDbConnection conn, IDbTransaction trans, string machineId, string appName) {
      var sql = "select * from " + TableGeraete + " where " + _clause;

      return conn.QueryWithUserFieldsFirstOrDefault<MDEGeraeteItem>(sql, new { MachineID = machineId, AppName = appName.ToLower() }, trans);
    }

    public static void Save(IDbConnection conn, IDbTransaction trans, MDEGeraeteItem item) {
      // A replace is a delete followed by an insert. Run both in one transaction, or a failed
      // insert leaves the device row removed.
      Delete(conn, trans, item);
      conn.Insert(item, trans);
    }

    public static void Delete(IDbConnection conn, IDbTransaction trans, MDEGeraeteItem item) {
      var sql = "delete from " + TableGeraete + " where " + _clause + ";";

      conn.Execute(sql, new { item.MachineID, AppName = item.AppName.ToLower() }, trans);
    }

    public static void RefreshUsageTime(IDbConnection conn, IDbTransaction trans, string machineId, string appName) {
      // Sets the last-login date to the server's GetDate(). When no row matches, no row changes
      // and no error is raised.
      var sql = $"update {TableGeraete} set DatumLetzteAnmeldung = GetDate() where MachineID = @MachineID and LOWER(AppName) = @AppName;";

      conn.Execute(sql, new { MachineID = machineId, AppName = appName.ToLower() }, trans);
    }
  }
}
