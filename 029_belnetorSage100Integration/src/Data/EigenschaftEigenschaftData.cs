/*
 * Reads and upserts rows of abaEigenschaftenEigenschaften. All rows are kept in a static
 * dictionary per connection string, keyed by Eigenschaft. Get loads and stores the table on first
 * use, the single-value Get searches that dictionary, and Save writes through the connection and
 * then drops the entry.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using belnetor.Sage100.Integration.Extensions;
using belnetor.Shared.Data;
using Dapper;

namespace belnetor.Sage100.Integration.Data
{
    public class EigenschaftEigenschaftData
    {
        /// <summary>
        /// Cached per connection string and cleared only by Save, so rows added later by other processes
        /// stay invisible until the process restarts.
        /// </summary>
        private static readonly ConcurrentDictionary<string, Dictionary<Int32, EigenschaftEigenschaftItem>> _cache = new ConcurrentDictionary<string, Dictionary<int, EigenschaftEigenschaftItem>>();

        public static Dictionary<Int32, EigenschaftEigenschaftItem> Get(IDbConnection conn, IDbTransaction trans)
        {
            Dictionary<Int32, EigenschaftEigenschaftItem> dict;
            var key = conn.ConnectionString;
            // Connections with the same connection string share one cached table, whatever
            // transaction they carry.
            if (_cache.TryGetValue(key, out dict))
                return dict;

            var sql = "select * from abaEigenschaftenEigenschaften with (readuncommitted) ";

            // ToDictionary throws if two rows have the same Eigenschaft value.
            dict = conn.Query<EigenschaftEigenschaftItem>(sql, null, trans, true)
                       .ToDictionary(b => b.Eigenschaft, b => b);

            // When two threads load at the same time, the last one to finish replaces the other's
            // dictionary.
            _cache.AddOrUpdate(key, dict, (existingKey, oldValue) => dict);


            return dict;
        }

        public static EigenschaftEigenschaftItem Get(IDbConnection conn, IDbTransaction trans, Int32 eigenschaft)
        {
            var dictionary = Get(conn, trans);
            // Returns null when no row has that Eigenschaft; the values are scanned rather than
            // looked up by key.
            return dictionary.Values.FirstOrDefault(e => e.Eigenschaft == eigenschaft);
        }

        public static void Save(IDbConnection conn, IDbTransaction trans, EigenschaftEigenschaftItem item)
        {
            // Upserts by Eigenschaft; the cache entry for this connection is dropped so Get reloads.
            var sql = SqlBuilder.GetSqlUpsertString<EigenschaftEigenschaftItem>(conn, trans, "abaEigenschaftenEigenschaften", "Eigenschaft = @Eigenschaft");

            conn.Execute(sql, item, trans);

            Dictionary<Int32, EigenschaftEigenschaftItem> removed;
            _cache.TryRemove(conn.ConnectionString, out removed);
        }
    }
}
