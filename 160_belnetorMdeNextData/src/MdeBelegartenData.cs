/*
 * Loads Belegart rows together with their resolved Eigenschaften, favourites and AnzeigeGruppe.
 * Get by Kennzeichen returns one row; Get by AnzeigeGruppe and GetFavourites return lists, and
 * both pass them through GetMdeBelegartenWithDetails. That method applies the user's allow and
 * deny rows and then attaches the favourites of all users to each Belegart it keeps. The
 * readuncommitted hint is SQL Server syntax and is removed when the engine is MySQL.
 */
using System.Linq;
using System.Data;
using Dapper;
using belnetor.Data;
using System.Collections.Generic;

namespace belnetor.MdeNext.Data {
  public static class MdeBelegartenData {
    /// <summary>
    /// The underlying values 0, 1 and 2 are what the short SecurityLevel column is compared with.
    /// </summary>
    private enum BelegartUserSecurityLevel : short {
      OnlyDruck,
      Zulassen,
      Verboten
    }
    /// <summary>
    /// For each Eigenschaft key, one row is chosen in this order. First comes a mandant row
    /// (Mandant &gt; 0) whose Bereich contains kennzeichen, ignoring case and holding no '*'. Next
    /// comes a mandant row whose Bereich is exactly '*', and then the same two tests run on global
    /// rows (Mandant 0). A key with no match maps to null. Example: rows (0, '*', 'A') and (3,
    /// 'WE;WA', 'B') with kennzeichen 'we' give 'B'. Contains is a substring test, so 'WE' also
    /// matches the Bereich 'AWE'.
    /// </summary>
    private static Dictionary<int, string> GetEigenschaften(IEnumerable<EigenschaftenItem> eigenschaften, string kennzeichen) {
      var ret = new Dictionary<int, string>();

      var keyIds = eigenschaften.GroupBy(e => e.Eigenschaft);
      foreach (var keyGroup in keyIds) {
        var eigenschaft = keyGroup
                                .Where(i => i.Mandant > 0 && i.Bereich.ToUpper().Contains(kennzeichen.ToUpper()) && !i.Bereich.ToUpper().Contains("*"))
                                .FirstOrDefault();
        eigenschaft ??= keyGroup
                          .Where(i => i.Mandant > 0 && i.Bereich == "*")
                          .FirstOrDefault();

        eigenschaft ??= keyGroup
                          .Where(i => i.Mandant == 0 && i.Bereich.ToUpper().Contains(kennzeichen.ToUpper()) && !i.Bereich.ToUpper().Contains("*"))
                          .FirstOrDefault();
        eigenschaft ??= keyGroup
                          .Where(i => i.Mandant == 0 && i.Bereich == "*")
                          .FirstOrDefault();

        if (eigenschaft != null) {
          ret.Add(eigenschaft.Eigenschaft, eigenschaft.Wert);
        } else {
          ret.Add(keyGroup.Key, null);
        }
      }
      return ret;
    }

    /// <summary>
    /// Returns the favourites of all users for this Belegart; since the filter fixes Mandant, the
    /// rows come out ordered by Typ and then SortierIndex.
    /// </summary>
    private static IEnumerable<BelegartenUserFavoritenItem> GetFavoriten(IDbConnection conn, IDbTransaction trans, short manId, string kennzeichen) {
      string sql = "select * from abaMdeBelegartenUserFavoriten bf where bf.Mandant = @manId and Kennzeichen = @kennzeichen order by bf.Mandant desc, bf.Typ, bf.SortierIndex";
      return conn.Query<BelegartenUserFavoritenItem>(sql, new { manId, kennzeichen }, transaction: trans);
    }

    /// <summary>
    /// The Belegart row is matched by Kennzeichen alone, without Mandant or Aktiv, and manId only
    /// scopes the Eigenschaften and favourites. When no row exists, null is returned and the
    /// follow-up queries are skipped.
    /// </summary>
    public static MdeBelegartenItem Get(IDbConnection conn, IDbTransaction trans, short manId, string kennzeichen) {
      string sql = "select * from abaMdeBelegarten with (readuncommitted) where Kennzeichen = @kennzeichen";
      if (conn.DBEngine() == DatabaseEngine.MySQL) { sql = sql.Replace("with (readuncommitted)", ""); }

      var item = conn.QueryFirstOrDefault<MdeBelegartenItem>(sql, new { kennzeichen }, transaction: trans);
      if (item == null) return null;

      IEnumerable<EigenschaftenItem> eigenschaften = EigenschaftenData.GetBereich(conn, trans, manId, kennzeichen);
      item.Eigenschaften = GetEigenschaften(eigenschaften, kennzeichen);

      item.Favoriten.AddRange(GetFavoriten(conn, trans, manId, kennzeichen));
      return item;
    }

    public static IEnumerable<MdeBelegartenItem> Get(IDbConnection conn, IDbTransaction trans, short manId, int anzeigegruppe, string userName, string arbeitsplatz) {
      string sql = "select * from abaMdeBelegarten with (readuncommitted) where Aktiv = -1 and AnzeigeGruppe = @anzeigegruppe";
      if (conn.DBEngine() == DatabaseEngine.MySQL) { sql = sql.Replace("with (readuncommitted)", ""); }

      var items = conn.Query<MdeBelegartenItem>(sql, new { anzeigegruppe }, transaction: trans);
      foreach (var item in items) {
        IEnumerable<EigenschaftenItem> eigenschaften = EigenschaftenData.GetBereich(conn, trans, manId, item.Kennzeichen);
        item.Eigenschaften = GetEigenschaften(eigenschaften, item.Kennzeichen);
        item.AnzeigeGruppeItem = MdeBelegartenAnzeigeGruppeData.Get(conn, trans, manId, (int)item.AnzeigeGruppe.GetValueOrDefault());
      }
      return GetMdeBelegartenWithDetails(conn, trans, manId, userName, arbeitsplatz, items);
    }

    /// <summary>
    /// The inner join keeps only fields whose Class and Field pair exists in USysClassFields, and
    /// distinct drops the duplicate rows that the join could produce.
    /// </summary>
    public static IEnumerable<MdeBelegartenUserFieldsItem> GetDefinedUserFields(IDbConnection conn, IDbTransaction trans, short manId, string kennzeichen, string className) {
      string sql = "Select distinct a.* from abaMdeBelegartenUserFields a "
        + " inner join USysClassFields c on a.Class = c.Class and a.Field = c.Field"
        + " where a.Aktiv = -1 and a.Mandant = @Mandant and a.Kennzeichen = @Kennzeichen and a.Class = @Class"
        + " order by Sortierung";
      return conn.Query<MdeBelegartenUserFieldsItem>(sql, new { Mandant = manId, Kennzeichen = kennzeichen, Class = className }, transaction: trans);
    }

    public static IEnumerable<MdeBelegartenItem> GetFavourites(IDbConnection conn, IDbTransaction trans, short manId, string userName, string arbeitsplatz) {
      string sql = "select b.* from abaMdeBelegarten b "
        + " inner join abaMdeBelegartenUserFavoriten bf on b.Kennzeichen = bf.Kennzeichen"
        + " where b.Aktiv = -1 and bf.UserName = @userName and bf.Mandant = @manId and bf.Typ = @Typ"
        + " order by bf.SortierIndex";
      // Only this user's favourites of Typ Belegart are read, in SortierIndex order, and the later
      // filter keeps that order.
      var items = conn.Query<MdeBelegartenItem>(sql, new { userName, manId, Typ = FavoritTyp.Belegart }, transaction: trans);

      return GetMdeBelegartenWithDetails(conn, trans, manId, userName, arbeitsplatz, items);
    }

    private static IEnumerable<MdeBelegartenItem> GetMdeBelegartenWithDetails(IDbConnection conn, IDbTransaction trans, short manId, string userName, string arbeitsplatz, IEnumerable<MdeBelegartenItem> belegarten) {
      // Security rows for '<alle>' and for the given Arbeitsplatz are combined; Dapper buffers
      // them, so enumerating them repeatedly below does not query again.
      var user = conn.Query<MdeBelegartenUserItem>(
        "select * from abaMdeBelegartenUser where Aktiv = -1 and Mandant = @manId and UserName = @userName and Arbeitsplatz in ('<alle>', @arbeitsplatz)"
        , new { manId, userName, arbeitsplatz }
        , transaction: trans);
      var ret = new List<MdeBelegartenItem>();
      // If the user has no Zulassen row at all, every Belegart is kept except those with a
      // Verboten row. Once any Zulassen row exists, only Belegarten with their own Zulassen row
      // are kept. Example: rows {WE Verboten} keep all but WE, while rows {WE Zulassen, WA
      // Verboten} keep only WE. OnlyDruck rows never change the result.
      if (!user.Any(u => u.SecurityLevel == (short)BelegartUserSecurityLevel.Zulassen)) {
        ret.AddRange(
          from b in belegarten
          where !(from u in user
                  where u.Kennzeichen == b.Kennzeichen
                        && u.SecurityLevel == (short)BelegartUserSecurityLevel.Verboten
                  select u.Kennzeichen).Any()
          select b
        );
      } else {
        ret.AddRange(
          from b in belegarten
          where (from u in user
                 where u.Kennzeichen == b.Kennzeichen
                       && u.SecurityLevel == (short)BelegartUserSecurityLevel.Zulassen
                 select u.Kennzeichen).Any()
          select b
        );
      }

      // One query per kept Belegart loads the favourites of all users, ordered by UserName
      // descending and regardless of Typ.
      string sql = "select * from abaMdeBelegartenUserFavoriten where Mandant = @Mandant and Kennzeichen = @Kennzeichen order by UserName desc";
      foreach (var b in ret) {
        b.Favoriten.AddRange(
          conn.Query<BelegartenUserFavoritenItem>(sql, new { Mandant = manId, Kennzeichen = b.Kennzeichen }, transaction: trans)
        );
      }

      return ret;
    }
  }
}
