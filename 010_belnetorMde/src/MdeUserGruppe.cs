/*
 * Loads all user groups from abaMdeUserGruppen into a dictionary keyed by lowercase group name.
 * The dictionary is cached per connection string in a static concurrent cache. The by-name Get
 * lowercases its argument and looks it up in that dictionary. MdeUserGruppe holds one group row
 * with its printer and label settings.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using Dapper;

namespace belnetor.Mde
{
    public static class MdeUserGruppeData
    {
        #region Fields
        private static readonly ConcurrentDictionary<string, Dictionary<string, MdeUserGruppe>> _cache = new ConcurrentDictionary<string, Dictionary<string, MdeUserGruppe>>();
        #endregion
        #region Access
        public static Dictionary<string, MdeUserGruppe> Get(IDbConnection conn, IDbTransaction trans, Boolean cache = true)
        {
            // An existing entry is returned even when cache is false; the flag only decides
            // whether a new load is stored.
            if (_cache.TryGetValue(conn.ConnectionString, out var dict))
                return dict;

            var sql = "select * from " +
                $"abaMdeUserGruppen with (readuncommitted) ";

            // The query does not filter by Mandant, so groups of every Mandant share one
            // dictionary. Two names that match ignoring case make ToDictionary throw, and a null
            // Gruppe throws on ToLower.
            dict = conn.Query<MdeUserGruppe>(sql, null, trans).ToDictionary(b => b.Gruppe.ToLower(), b => b);

            if (cache) _cache.AddOrUpdate(conn.ConnectionString, dict, (key, oldValue) => dict);
            return dict;
        }
        public static MdeUserGruppe Get(IDbConnection conn, IDbTransaction trans, string gruppe, Boolean cache = true)
        {
            var user = Get(conn, trans, cache);
            // A null gruppe throws on ToLower; an unknown group returns null.
            if (user.ContainsKey(gruppe.ToLower()))
                return user[gruppe.ToLower()];
            else
                return null;
        }
        #endregion
    }
    public class MdeUserGruppe
    {
        public Int16 Mandant { get; set; }
        public string Gruppe { get; set; }
        public string Matchcode { get; set; }
        public string DruckerEK { get; set; }
        public string DruckerVK { get; set; }
        public string DruckerLager { get; set; }
        public string DruckerPps { get; set; }
        public string DruckerKom { get; set; }
        public string EtikettKom { get; set; }
        public string DruckerMischpalette { get; set; }
        public string EtikettMischpalette { get; set; }
        public string DruckerVaterpalette { get; set; }
        public string EtikettVaterpalette { get; set; }

        public Boolean Aktiv { get; set; }
    }
}
