using System;
using System.Collections.Concurrent;

namespace belnetor.Shared.Data
{
    /// <summary>
    /// Generated statements per entity type and operation; the first statement stored for a key stays.
    /// </summary>
    internal class SqlBuilderCache
    {
        private readonly ConcurrentDictionary<string, string> _cacheSqlStrings = new ConcurrentDictionary<string, string>();

        private static string CacheKey(Type type, string operation) => $"{type}:{operation}";

        public string Get(Type type, string operation) => _cacheSqlStrings.TryGetValue(CacheKey(type, operation), out var sql) ? sql : null;

        public void Add(Type type, string operation, string value) => _cacheSqlStrings.TryAdd(CacheKey(type, operation), value);
    }
}
