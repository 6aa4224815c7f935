/*
 * Reads the active abaMdeBelegartenArtikel rows of a mandant whose Kennzeichen equals the given
 * one or the wildcard '*', ordered by Kennzeichen descending.
 */
using System.Collections.Generic;
using System.Data;

using Dapper;

namespace belnetor.MdeNext.Data {
  public static class MdeBelegartenArtikelData {
    public static IEnumerable<MdeBelegartenArtikelItem> Get(IDbConnection conn, IDbTransaction trans, short manId, string kennzeichen) {
      string sql = "Select * from abaMdeBelegartenArtikel a where a.Aktiv = -1 and a.Mandant = @Mandant and a.Kennzeichen in (@Kennzeichen, '*') order by Kennzeichen desc";
      return conn.Query<MdeBelegartenArtikelItem>(sql, new { Mandant = manId, Kennzeichen = kennzeichen }, transaction: trans);
    }
  }
}
