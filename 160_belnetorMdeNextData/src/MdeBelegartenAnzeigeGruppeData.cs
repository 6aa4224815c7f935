/*
 * Reads the active AnzeigeGruppe rows of a mandant in AnzeigeIndex order and fills each one's
 * Belegarten through MdeBelegartenData for the given user and Arbeitsplatz; the ID overload
 * returns a single group without its Belegarten.
 */
using System.Collections.Generic;
using System.Data;
using System.Linq;

using Dapper;

namespace belnetor.MdeNext.Data {
  public static class MdeBelegartenAnzeigeGruppeData {
    public static IEnumerable<MdeBelegartenAnzeigegruppeItem> Get(IDbConnection conn, IDbTransaction trans, short manId, string username, string arbeitsplatz) {
      string sql = "Select * from abaMdeBelegartenAnzeigeGruppen where Aktiv = -1 and Mandant = @Mandant order by AnzeigeIndex";

      var artikelangen = conn.Query<MdeBelegartenAnzeigegruppeItem>(sql, new { Mandant = manId }, transaction: trans);
      // Dapper buffers Query results by default, so the groups filled in this loop are the same
      // objects that are returned.
      foreach (var ag in artikelangen) {
        ag.Belegarten.AddRange(MdeBelegartenData.Get(conn, trans, manId, ag.ID, username, arbeitsplatz));
      }
      return artikelangen;
    }

    /// <summary>
    /// There is no Aktiv filter here, so inactive groups are found too.
    /// </summary>
    public static MdeBelegartenAnzeigegruppeItem Get(IDbConnection conn, IDbTransaction trans, short manId, int id) {
      string sql = "Select * from abaMdeBelegartenAnzeigeGruppen where ID = @id and Mandant = @Mandant order by AnzeigeIndex";
      return conn.QueryFirstOrDefault<MdeBelegartenAnzeigegruppeItem>(sql, new { Mandant = manId, id }, transaction: trans);
    }
  }
}
