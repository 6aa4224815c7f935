/*
 * Loads the positions of one MDE document and returns them as a tree. The ORDER BY is read from
 * the abaEigenschaften settings table, and SQL text is adjusted for SQLite. Load carriers and
 * references are fetched once for the whole document and then attached to each position by
 * MdeBelPosID. Articles are looked up in one batch, and child positions are then linked to their
 * parents. Only the top-level positions are returned.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using belnetor.Extensions.Data;
using Dapper;

namespace belnetor.Mde.Next.Data {
  public static class MdeBelegPositionenData {
    public const string TableBelegePositionen = "abaMdeBelegePositionen";

    /// <summary>
    /// An empty set returns at once, so ArtikelData is never called with an empty number list.
    /// </summary>
    private static void DistributeArtikeln(IDbConnection conn, IDbTransaction trans, short manId, IEnumerable<MdeBelegPosition> positions) {
      if (!positions.Any()) {
        return;
      }

      // Blank and whitespace-only article numbers are dropped from the batch lookup. Repeated
      // numbers are passed as they are.
      var items = ArtikelData.Get(conn, trans, manId, positions.Where(a => !string.IsNullOrWhiteSpace(a.Artikelnummer)).Select(p => p.Artikelnummer).ToArray());

      foreach (var pos in positions) {
        if (!string.IsNullOrEmpty(pos.Artikelnummer)) {
          // Matching ignores case, so "ab1" finds "AB1". A position with no matching article gets
          // null. A whitespace-only number passes the IsNullOrEmpty check but can never match, so
          // it also gets null.
          pos.ArtikelItem = items.FirstOrDefault(a => a.Artikelnummer.ToLower() == pos.Artikelnummer.ToLower());
        }
      }
    }

    /// <summary>
    /// Relies on the same position objects being enumerated each time, so that SubPositionen
    /// assignments are still visible in the returned roots.
    /// </summary>
    private static IEnumerable<MdeBelegPosition> BuildHierarchie(IEnumerable<MdeBelegPosition> positionen) {
      foreach (var pos in positionen) {
        // A position's children are those whose MdeBelPosStID equals its MdeBelPosID, sorted by
        // id. Every position is compared with every other one, so the cost grows with the square
        // of the count.
        pos.SubPositionen = positionen.Where(p => p.MdeBelPosStID == pos.MdeBelPosID).OrderBy(r => r.MdeBelPosID).ThenBy(r => r.MdeBelPosStID).ToList();
      }

      // Roots are positions whose parent id is null or 0. For example, position 5 with parent id 0
      // is returned, and position 7 with parent id 5 appears only inside 5's SubPositionen. The
      // filter is evaluated lazily.
      return positionen.Where(p => p.MdeBelPosStID.GetValueOrDefault() == 0);
    }

    public static IEnumerable<MdeBelegPosition> Get(IDbConnection conn, IDbTransaction trans,
      short manId, int sessionId, string machineId, long mdeBelId, string mdeBelegkennzeichen) {
      var sql = "select p.*, avt.AuspraegungText, lpL.Kurzbezeichnung as KurzbezeichnungLagerplatz, lpH.Kurzbezeichnung as KurzbezeichnungHerkunftsLPKennung " +
                "from abaMdeBelegePositionen p with (readuncommitted) " +
                " left join ELBELORArtikel a with (readuncommitted) on p.Mandant = a.Mandant and p.Artikelnummer = a.Artikelnummer " +
                " left join ELBELORArtikelVarianten av with (readuncommitted) on p.Mandant = av.Mandant and p.Artikelnummer = av.Artikelnummer and p.AuspraegungID = av.AuspraegungID " +
                "left join ELBELORVariantenAnzeigeTexte avt with (readuncommitted) on p.Mandant = avt.Mandant and p.AuspraegungID = avt.AuspraegungID " +
                // Kurzbezeichnung
                " left join ELBELORLagerplaetze lpL with (readuncommitted) on lpL.Mandant = p.Mandant and lpL.PlatzID = isnull(p.LagerplatzID, 0) " +
                " left join ELBELORLagerplaetze lpH with (readuncommitted) on lpH.Mandant = p.Mandant and lpH.PlatzID = isnull(p.HerkunftsLPKennung, 0) " +
                " where p.Mandant = @Mandant and p.SessionID = @SessionID and p.MachineID = @MachineID and p.MdeBelID = @MdeBelID " +
                "order by " + GetSortierung(conn, trans, manId, mdeBelegkennzeichen); // Sortierung = 10101

      // Konvertiere für MySQL
      if (conn.DBEngine() == DatabaseEngine.Sqlite) {
        // SQLite has no isnull, so ifnull is used instead.
        sql = sql.Replace("isnull(", "ifnull(");
        // SQLite does not accept SQL Server table hints, so they are removed.
        sql = sql.Replace("with (readuncommitted)", "");
      }

      var query =
        conn.QueryWithUserFields<MdeBelegPosition>(sql, null, new { Mandant = manId, SessionID = sessionId, MachineID = machineId, MdeBelID = mdeBelId }, trans);

      // Both child sets are loaded once per document rather than once per position.
      var ladungstraeger = MdeBelegePositionenLadungstraegerData.Get(conn, trans, manId, sessionId, machineId, mdeBelId);
      var referenzen = MdeBelegePositionenReferenzData.Get(conn, trans, manId, sessionId, machineId, mdeBelId);
      // Each child also gets a Parent back-reference to its position. References are ordered by
      // ReferenzBelPosID, then by ReferenzBelPosStID.
      foreach (var p in query) {
        p.Ladungstraeger = ladungstraeger.Where(r => p.MdeBelPosID == r.MdeBelPosID).ToList();
        p.Ladungstraeger.ForEach(r => r.Parent = p);
        p.Referenzen = referenzen.Where(r => p.MdeBelPosID == r.MdeBelPosID).OrderBy(r => r.ReferenzBelPosID).ThenBy(r => r.ReferenzBelPosStID).ToList();
        p.Referenzen.ForEach(r => r.Parent = p);
      }

      DistributeArtikeln(conn, trans, manId, query);

      var hierarchie = BuildHierarchie(query);

      return hierarchie;
    }

    /// <summary>
    /// Returns the text that goes after ORDER BY: either a stored setting or the default position
    /// order.
    /// </summary>
    private static string GetSortierung(IDbConnection conn, IDbTransaction trans, short manId, string mdeBelegkennzeichen) {
      // When rows exist for both the tenant and tenant 0, the descending Mandant order picks the
      // tenant's row. Bereich is matched as '*' or as a substring containing the document code.
      var sql = "select top 1 e.Wert from abaEigenschaften e with (readuncommitted)" +
                $" where e.Mandant in (0, {manId}) and e.Eigenschaft = {10101}" +
                "  and (e.Bereich = '*' or e.Bereich like @Bereich) order by e.Mandant desc, e.Bereich desc";

      // Konvertiere für MySQL
      if (conn.DBEngine() == DatabaseEngine.Sqlite) {
        sql = sql.Replace("select top 1", "select");
        sql = sql.Replace("isnull(", "ifnull(");
        sql = sql.Replace("with (readuncommitted)", "");
        // SQLite uses LIMIT instead of TOP, so "top 1" is removed and "limit 1" is appended.
        sql += " limit 1";
      }

      var sort = conn.QueryFirstOrDefault<string>(sql, new { Bereich = "%" + mdeBelegkennzeichen + "%" }, trans);
      if (!string.IsNullOrWhiteSpace(sort)) {
        // The stored value uses semicolons between columns. For example,
        // "p.Posindex;p.MdeBelPosID" becomes "p.Posindex,p.MdeBelPosID". The result is inserted
        // into the SQL text as it stands.
        return sort.Replace(";", ",");
      }

      // Used when no setting exists or when the setting is blank.
      return "p.Posindex, p.MdeBelPosID, p.MdeBelPosStID";
    }
  }
}
