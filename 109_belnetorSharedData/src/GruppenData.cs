/*
 * Looks up groups in ELBELORGruppen by Mandant and type, treating Mandant 0 as the fallback set of
 * groups when a Mandant has none of its own.
 */
namespace belnetor.Shared.Data
{
  using System.Collections.Concurrent;
  using System.Collections.Generic;
  using System.Data;
  using System.Linq;
  using Dapper;

  public static class GruppenData
  {
    private static readonly ConcurrentDictionary<string, GruppeItem> _cacheGruppe = new ConcurrentDictionary<string, GruppeItem>();

    #region Get
    public static IEnumerable<GruppeItem> Get(IDbConnection conn, IDbTransaction transaction, short manId, int typ)
    {
      var sql = $"select * from ELBELORGruppen with (readuncommitted) where Mandant = @Mandant and Typ=@typ";
      var param = new { Mandant = manId, typ = typ };
      var items = DapperIntegration.QueryWithUserFields<GruppeItem>(conn, sql, param, transaction);
      // An empty result for a non-zero manId is retried once with Mandant 0; for Mandant 0 itself
      // the empty result is returned.
      if (items == null || !items.Any() && manId != 0)
      {
        return Get(conn, transaction, 0, typ);
      }

      return items;
    }

    public static GruppeItem Get(IDbConnection conn, IDbTransaction transaction, short manId, int typ, string gruppe, bool cache = true)
    {
      // Both the Mandant's own row and the Mandant 0 row can match; order by Mandant desc with top
      // 1 picks the own row, e.g. manId 5 with rows for 0 and 5 returns the row of 5.
      var sql = $"select top 1 * from ELBELORGruppen with (readuncommitted) where Mandant in (0, @Mandant) and Typ=@typ and Gruppe = @gruppe order by Mandant desc";
      var param = new { Mandant = manId, typ = typ, gruppe = gruppe };
      var item = DapperIntegration.QueryWithUserFieldsFirstOrDefault<GruppeItem>(conn, sql, param, transaction);
      if (item == null)
        return null;

      return item;
    }

    public static string GetBezeichnung(IDbConnection conn, IDbTransaction transaction, short manId, int typ, string gruppe, bool cache = true)
    {
      var item = Get(conn, transaction, manId, typ, gruppe, cache);
      // Falls back to the group key itself when no row or no text is found, so callers get a
      // displayable string.
      if (item == null || string.IsNullOrWhiteSpace(item.Bezeichnung))
        return gruppe;

      return item.Bezeichnung;
    }
    #endregion
  }
}
