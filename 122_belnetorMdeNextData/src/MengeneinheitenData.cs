/*
 * Caches units of measure in a process-wide dictionary keyed by the lower-cased unit. A cache miss
 * reloads the whole table. If the unit is still unknown, a placeholder holding only the unit name
 * is added, so repeated lookups of that unit skip the database until Reset clears the cache.
 */
using Dapper;
using System.Collections.Generic;
using System.Data;
using System.Linq;

namespace belnetor.Mde.Next.Data
{
    public class MengeneinheitenData : IResetCache
    {

        /// <summary>
        /// Shared across all instances and callers, keyed by lower-cased unit; access is
        /// serialized by _Lock.
        /// </summary>
        private static Dictionary<string, MengeneinheitenItem> _Items = new Dictionary<string, MengeneinheitenItem>();
        private static readonly object _Lock = new object();

        public static MengeneinheitenItem Get(IDbConnection conn, IDbTransaction trans, string me)
        {
            lock (_Lock)
            {
                if (_Items == null) _Items = new Dictionary<string, MengeneinheitenItem>();
                if (_Items.ContainsKey(me.ToLower())) return _Items[me.ToLower()];

                string sql = $"select * from abaMengeneinheiten";
                // The reload replaces the whole dictionary. ToDictionary throws if two units
                // differ only in case.
                _Items = conn.Query<MengeneinheitenItem>(sql, transaction: trans).ToDictionary(a => a.ME.ToLower());
                if (!_Items.ContainsKey(me.ToLower())) _Items.Add(me.ToLower(), new MengeneinheitenItem() { ME = me });
                return _Items[me.ToLower()];
            }
        }

        public void Reset()
        {
            lock (_Lock)
            {
                if (_Items == null) return;
                _Items.Clear();
            }
        }
    }
}
