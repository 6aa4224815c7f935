/*
 * Loads all users from abaMdeUser into a dictionary keyed by lowercase user name and attaches each
 * user's group from MdeUserGruppeData. The dictionary is cached per connection string in a static
 * concurrent cache. Lookups by name lowercase the name and use that dictionary. Two more methods
 * read and set the PasswortEncryptionDone flag in USysSetup for a Mandant.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using belnetor.Shared.Data;
using Dapper;

namespace belnetor.Mde
{
    public static class MdeUserData
    {
        #region Fields
        private static readonly ConcurrentDictionary<string, Dictionary<string, MdeUser>> _cache = new ConcurrentDictionary<string, Dictionary<string, MdeUser>>();
        #endregion

        #region Access
        public static Dictionary<string, MdeUser> Get(IDbConnection conn, IDbTransaction trans, Boolean cache = true)
        {
            // An existing entry is returned even when cache is false; the flag only decides
            // whether a freshly loaded dictionary is stored.
            if (_cache.TryGetValue(conn.ConnectionString, out var dict))
                return dict;

            var sql = "select * from " +
                $"abaMdeUser with (readuncommitted) ";

            // User names that differ only in case make ToDictionary throw, and a null UserName
            // throws on ToLower.
            dict = conn.Query<MdeUser>(sql, null, trans).ToDictionary(b => b.UserName.ToLower(), b => b);
            foreach (var item in dict.Values.Where(b => !string.IsNullOrWhiteSpace(b.Gruppe)))
                item.GruppeItem = MdeUserGruppeData.Get(conn, trans, item.Gruppe);

            if (cache) _cache.AddOrUpdate(conn.ConnectionString, dict, (key, oldValue) => dict);
            return dict;
        }
        public static MdeUser Get(IDbConnection conn, IDbTransaction trans, string userName, Boolean cache = true)
        {
            var user = Get(conn, trans, cache);
            // A null userName throws on ToLower; an unknown name returns null.
            if (user.ContainsKey(userName.ToLower()))
                return user[userName.ToLower()];
            else
                return null;
        }
        public static void Save(IDbConnection conn, IDbTransaction trans, MdeUser item)
        {
            // Upserts the row keyed by Username. A dictionary already cached by Get keeps its old
            // entry.
            var sql = SqlBuilder.GetSqlUpsertString<MdeUser>(conn, trans, "abaMdeUser", "Username = @UserName", null, null, true);
            conn.Execute(sql, item, trans);
        }
        public static bool PasswortEncryptionDone(IDbConnection conn, IDbTransaction trans, Int16 manId)
        {
            var sql = $"select top 1 -1 from USysSetup where [Tree] = 'belnetor' and Token = 'MDE' and Property = 'PasswortEncryptionDone' and [Value] = @Mandant";

            var i = conn.QueryFirstOrDefault<int>(sql, new
            {
                Mandant = manId.ToString()
            }, trans);
            // QueryFirstOrDefault<int> yields 0 when no row matches and -1 when the flag row
            // exists.
            return i == -1;
        }
        public static void PasswortEncryptionSave(IDbConnection conn, IDbTransaction trans, Int16 manId)
        {
            // The delete has no Value condition, so it removes the flag rows of every Mandant
            // before inserting the one for manId.
            var sql = "delete from USysSetup where [Tree] = 'belnetor' and [Token] = 'MDE' and [Property] = 'PasswortEncryptionDone'; " +
                "insert into USysSetup ([Tree], [Token], [Property], [Value]) values ('belnetor', 'MDE', 'PasswortEncryptionDone', @Mandant)";
            conn.Execute(sql, new
            {
                Mandant = manId.ToString()
            }, trans);
        }
        #endregion
    }
}
