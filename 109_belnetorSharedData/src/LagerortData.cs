/*
 * Loads storage locations from ELBELORLagerorte together with their storage places from
 * ELBELORLagerplaetze, either by location key or by the ID of one place. The key lookup keeps
 * found locations in a process-wide cache keyed by Mandant and key; the place ID lookup always
 * queries.
 */
namespace belnetor.Shared.Data
{
  using System.Collections.Concurrent;
  using System.Collections.Generic;
  using System.Data;
  using System.Linq;
  using Dapper;
  using NLog;

  public static class LagerortData
  {
    private static readonly ConcurrentDictionary<string, LagerortItem> _cacheLager = new ConcurrentDictionary<string, LagerortItem>();

    #region Get
    private static List<LagerplatzItem> GetLagerplaetze(IDbConnection conn, IDbTransaction transaction, short manId, string lagerkennung)
    {
      // Places are ordered by their three dimensions, so the list runs through the layout in a
      // fixed order.
      var sql = $"select * from ELBELORLagerplaetze with (readuncommitted) where Mandant=@Mandant and Lagerkennung=@lagerkennung order by Dimension1, Dimension2, Dimension3";
      var param = new { Mandant = manId, lagerkennung = lagerkennung };
      return DapperIntegration.QueryWithUserFields<LagerplatzItem>(conn, sql, param, transaction).ToList();
    }

    public static LagerortItem Get(IDbConnection conn, IDbTransaction transaction, short manId, string lagerkennung, bool cache = true)
    {
      // E.g. Mandant 3 and key "HL01" give "3:HL01".
      var cacheKey = $"{manId}:{lagerkennung}";
      // A cache hit returns the shared instance, so changes a caller makes to it are seen by later
      // callers.
      if (cache && _cacheLager.TryGetValue(cacheKey, out var lagerort))
        return lagerort;

      var sql = $"select * from ELBELORLagerorte with (readuncommitted) where Mandant=@Mandant and Lagerkennung=@lagerkennung";
      var param = new { Mandant = manId, lagerkennung = lagerkennung };
      var lager = conn.QueryWithUserFieldsFirstOrDefault<LagerortItem>(sql, param, transaction);
      // A location that is not found is not cached, so each such lookup queries again.
      if (lager == null)
        return null;

      lager.Lagerplaetze = GetLagerplaetze(conn, transaction, manId, lagerkennung);
      if (cache)
        _cacheLager.TryAdd(cacheKey, lager);

      return lager;
    }

    public static LagerortItem Get(IDbConnection conn, IDbTransaction transaction, short manId, int lagerplatzId, bool cache = true)
    {
      var sql = $"select distinct lo.* from ELBELORLagerorte lo with (readuncommitted) inner join ELBELORLagerplaetze lp with (readuncommitted) on lp.Mandant = lo.Mandant and lp.Lagerkennung = lo.Lagerkennung where lo.Mandant=@Mandant and lp.PlatzID = @lagerplatzId";
      var param = new { Mandant = manId, lagerplatzId = lagerplatzId };
      var lager = conn.QueryWithUserFieldsFirstOrDefault<LagerortItem>(sql, param, transaction);
      if (lager == null)
        return null;

      // The join found the location holding the place with that PlatzID; the place list is
      // reloaded by its Lagerkennung, so it holds all places of that location, not just the one
      // asked for.
      lager.Lagerplaetze = GetLagerplaetze(conn, transaction, manId, lager.Lagerkennung);
      return lager;
    }
    #endregion Get
  }
}
