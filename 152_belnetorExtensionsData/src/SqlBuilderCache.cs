/*
 * Per-instance cache of SQL text keyed "{type}:{operation}"; Get returns null on a miss, and Add
 * keeps the first value stored for a key.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using Microsoft.Data.Sqlite;

namespace belnetor.Extensions.Data
{
    internal class SqlBuilderCache
    {
        readonly ConcurrentDictionary<string, string> _cacheSqlStrings = new ConcurrentDictionary<string, string>();

        private static string CacheKey(Type type, string operation)
        {
            // There is no database prefix here, unlike DapperIntegration's cache, so one instance
            // holds a single entry per type and operation, whatever the database.
            return $"{type}:{operation}";
        }

        public string Get(Type type, string operation)
        {
            string cacheKey = CacheKey(type, operation);
            if (!_cacheSqlStrings.ContainsKey(cacheKey))
                return null;

            if (_cacheSqlStrings.TryGetValue(cacheKey, out string sql))
                return sql;

            return null;
        }
        public void Add(Type entity, string operation, string value)
        {
            string cacheKey = CacheKey(entity, operation);

            if (_cacheSqlStrings.ContainsKey(cacheKey))
                return;

            _cacheSqlStrings.TryAdd(cacheKey, value);
        }
    }
}
