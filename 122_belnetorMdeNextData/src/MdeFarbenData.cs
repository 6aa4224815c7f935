/*
 * Returns the rows of abaMdeFarben that have a non-empty hex colour id.
 */
using System.Collections.Generic;
using System.Data;
using belnetor.Extensions.Data;
using Dapper;

namespace belnetor.Mde.Next.Data {
  public static class MdeFarbenData {

    public static IEnumerable<MdeFarbenItemGen> Get(IDbConnection conn, IDbTransaction trans) {
      // Rows whose FarbeIdHex is null are treated as '' and so are excluded along with empty
      // values.
      var sql = $"select * from abaMdeFarben where isnull(FarbeIdHex, '') != ''";

      // MySQL kennt nicht isnull sondern IFNULL
      if (conn.DBEngine() == DatabaseEngine.Sqlite) {
        sql = sql.Replace("isnull(", "ifnull(");
      }

      var query = conn.Query<MdeFarbenItemGen>(sql, null, trans);

      return query;
    }
  }
}
