/*
 * Reads the active abaMdeBelegartenUser rows of one mandant and user name, across every
 * Arbeitsplatz and Kennzeichen, and drops the readuncommitted hint when the engine is MySQL.
 */
using System.Collections.Generic;
using System.Data;
using System.Linq;
using belnetor.Data;

using Dapper;

namespace belnetor.MdeNext.Data {
  public static class MdeBelegartenUserData {
    public static IEnumerable<MdeBelegartenUserItem> Get(IDbConnection conn, IDbTransaction trans, short manId, string userName) {
      string sql = "select * from abaMdeBelegartenUser with (readuncommitted) where Mandant = @manId and UserName = @userName and Aktiv = -1";
      if (conn.DBEngine() == belnetor.Data.DatabaseEngine.MySQL) { sql = sql.Replace("with (readuncommitted)", ""); }

      return conn.Query<MdeBelegartenUserItem>(sql, new { manId, userName }, transaction: trans);
    }
  }
}
