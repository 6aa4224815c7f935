/*
 * Reads the active abaMdeArbeitsplaetze rows (Aktiv = -1) of one mandant: either all of them,
 * ordered by Arbeitsplatz, or the first whose Arbeitsplatz equals the given name ignoring case.
 */
using System.Collections.Generic;
using System.Data;
using System.Linq;

using Dapper;

namespace belnetor.MdeNext.Data {
  public static class MdeArbeitsplaetzeData {
    public static IEnumerable<MdeArbeitsplatzItem> Get(IDbConnection conn, IDbTransaction trans, short manId) {
      string sql = "select * from abaMdeArbeitsplaetze where Mandant = @Mandant and Aktiv = -1 ";
      sql += " order by Arbeitsplatz";
      return conn.Query<MdeArbeitsplatzItem>(sql, new { Mandant = manId }, transaction: trans);
    }

    public static MdeArbeitsplatzItem Get(IDbConnection conn, IDbTransaction trans, short manId, string arbeitsplatz) {
      string sql = "select * from abaMdeArbeitsplaetze where Mandant = @Mandant and Aktiv = -1";
      string clause = "";

      // A null or blank name adds no filter, so the first active row of the mandant in
      // Arbeitsplatz order is returned instead of null.
      if (!string.IsNullOrWhiteSpace(arbeitsplatz)) {
        clause += " lower(Arbeitsplatz) = lower(@arbeitsplatz)";
      }

      if (!string.IsNullOrWhiteSpace(clause)) {
        sql += " and (" + clause + ")";
      }
      sql += " order by Arbeitsplatz";
      return conn.QueryFirstOrDefault<MdeArbeitsplatzItem>(sql, new { Mandant = manId, arbeitsplatz }, transaction: trans);
    }
  }
}
