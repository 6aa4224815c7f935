/*
 * Loads per-user document-type settings from abaMdeBelegartenUser for one Mandant and groups them
 * by Mandant, Kennzeichen and user name. The grouped result is kept in a static cache shared by
 * all threads. The lookup by Kennzeichen and user goes through the bulk Get, so only the first
 * call for a connection, Mandant and aktiv flag queries the table; later calls are answered from
 * memory. Both name parts of the key are lowercased, so lookups ignore case.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using Dapper;

namespace belnetor.Mde
{
    public static class MdeBelegartenUserData
    {
        #region Fields
        /// <summary>
        /// One dictionary per connection string, Mandant and aktiv flag; its keys carry Mandant, Kennzeichen and user name.
        /// </summary>
        private static readonly ConcurrentDictionary<string, Dictionary<string, List<MdeBelegartenUser>>> _cache = new ConcurrentDictionary<string, Dictionary<string, List<MdeBelegartenUser>>>();
        #endregion

        #region Access
        /// <summary>
        /// Backslashes in the user name become underscores, e.g. manId 1, kennzeichen "WE" and
        /// userName "DOM\User1" give "1:we:dom_user1". A null kennzeichen or userName throws on
        /// ToLower. Names that differ only in "\" versus "_" share one key.
        /// </summary>
        private static string GetKey(Int16 manId, string kennzeichen, string userName)
        {
            var key = userName.Replace("\\", "_");
            return $"{manId}:{kennzeichen.ToLower()}:{key.ToLower()}";
        }
        public static Dictionary<string, List<MdeBelegartenUser>> Get(IDbConnection conn, IDbTransaction trans, Int16 manId, Boolean aktiv = true)
        {
            // The cache key combines connection, manId and aktiv. Loaded results are always cached.
            var cacheKey = $"{conn.ConnectionString}|{manId}|{aktiv}";
            // A hit returns the cached dictionary object itself without querying, so the trans
            // argument of that call is not used.
            if (_cache.TryGetValue(cacheKey, out var dict))
                return dict;

            var sql = "select * from " +
                $"abaMdeBelegartenUser with (readuncommitted) where Mandant = @Mandant {(aktiv ? " and Aktiv = -1" : "")}";
            var items = conn.Query<MdeBelegartenUser>(sql, new
            {
                Mandant = manId
            }, trans).GroupBy(b => GetKey(manId, b.Kennzeichen, b.UserName));

            dict = new Dictionary<string, List<MdeBelegartenUser>>();
            foreach (var item in items)
            {
                var key = item.Key;
                var list = new List<MdeBelegartenUser>();
                list.AddRange(item.Select(b => b));
                dict.Add(key, list);
            }

            // If another thread stored a dictionary under the same key in the meantime, this one
            // replaces it.
            _cache.AddOrUpdate(cacheKey, dict, (key, oldValue) => dict);
            return dict;
        }
        /// <summary>
        /// Returns the list held in the cache, so changes made to it are seen by later calls. An
        /// unknown key yields a new empty list, never null.
        /// </summary>
        public static List<MdeBelegartenUser> Get(IDbConnection conn, IDbTransaction trans, Int16 manId, string kennzeichen, string userName, Boolean aktiv = true)
        {
            var dict = Get(conn, trans, manId, aktiv);
            var key = GetKey(manId, kennzeichen, userName);
            if (dict.ContainsKey(key))
                return dict[key];
            else
                return new List<MdeBelegartenUser>();
        }
        #endregion
    }
    public class MdeBelegartenUser
    {
        public Int16 Mandant { get; set; }
        public string Kennzeichen { get; set; }
        public string UserName { get; set; }
        public string Arbeitsplatz { get; set; }
        public Int16 Aktiv { get; set; }
        public Guid RowGuid { get; set; }

        public string DruckerKom { get; set; }
        public string EtikettKom { get; set; }
        public string DruckerMischpalette { get; set; }
        public string EtikettMischpalette { get; set; }
        public string DruckerVaterpalette { get; set; }
        public string EtikettVaterpalette { get; set; }
        public string DruckerPps { get; set; }
        public string EtikettPps { get; set; }
        public Int16? SecurityLevel { get; set; }
    }
}
