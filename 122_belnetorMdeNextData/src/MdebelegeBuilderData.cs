/*
 * Writes picture rows for MDE document positions and reports the largest stored picture id.
 */
using System.Collections.Generic;
using System.Data;
using belnetor.Extensions.Data;
using Dapper;

namespace belnetor.Mde.Next.Data {
  public static class MdebelegeBuilderData {
    public static void Insert(IDbConnection conn, IDbTransaction trans, IEnumerable<MdeBelegeBilderItem> items) {
      var sql = "insert into abaMdeBelegeBilder (Mandant,MachineID,SessionID,MdeBelID,MdeBelPosID,Bild,BildTyp,BildText) values (@Mandant,@MachineID,@SessionID,@MdeBelID,@MdeBelPosID,@Bild,@BildTyp,@BildText)";

      if (conn.DBEngine() == DatabaseEngine.Sqlite) {
        // Under SQLite the Id column is written explicitly, so each item's Id must already be set,
        // for example from MaxId plus one.
        sql = "insert into abaMdeBelegeBilder (Id, Mandant,MachineID,SessionID,MdeBelID,MdeBelPosID,Bild,BildTyp,BildText) values (@Id, @Mandant,@MachineID,@SessionID,@MdeBelID,@MdeBelPosID,@Bild,@BildTyp,@BildText)";
      }

      foreach (var item in items) {
        // Runs one insert per item within the caller's transaction. An empty sequence writes
        // nothing.
        conn.Execute(sql, item, trans);
      }
    }

    public static int MaxId(IDbConnection conn, IDbTransaction trans) {
      // The result is the largest Id currently in the table, within the transaction's view.
      var sql = "select MAX(Id) from abaMdeBelegeBilder";

      return conn.ExecuteScalar<int>(sql, null, trans);
    }
  }
}
