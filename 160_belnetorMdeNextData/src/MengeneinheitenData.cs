/*
 * Caches unit-of-measure rows in one static dictionary keyed by the lower-cased unit, shared by
 * all callers and guarded by a single lock.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using Dapper;

namespace belnetor.MdeNext.Data;

public class MengeneinheitenData : IResetCache
{
  static Dictionary<string, MengeneinheitenItem> _Items = new Dictionary<string, MengeneinheitenItem>();
  static readonly object _Lock = new object();
  public static MengeneinheitenItem Get(IDbConnection conn, IDbTransaction trans, string me)
  {
    lock (_Lock)
    {
      if (_Items == null)
        _Items = new();

      // On a miss the whole table is reloaded and replaces the cache. A unit that is still absent
      // gets a placeholder holding only ME, so later lookups for it hit the cache instead of
      // reloading. Two rows whose units differ only in case make ToDictionary throw.
      if (_Items.ContainsKey(me.ToLower()))
        return _Items[me.ToLower()];

      var sql = "select * from abaMengeneinheiten";
      _Items = conn.Query<MengeneinheitenItem>(sql, transaction: trans).ToDictionary(a => { return a.ME.ToLower(); });
      if (_Items.ContainsKey(me.ToLower()) == false)
        _Items.Add(me.ToLower(), new MengeneinheitenItem { ME = me });

      return _Items[me.ToLower()];
    }
  }

  /// <summary>
  /// Clears the static cache through an instance call, so the next Get reloads the table.
  /// </summary>
  public void Reset()
  {
    lock (_Lock)
    {
      if (_Items == null)
        return;
      _Items.Clear();
    }
  }
}
