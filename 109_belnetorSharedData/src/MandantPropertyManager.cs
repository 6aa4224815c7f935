/*
 * Returns client settings as text, int, short or bool through a process-wide cache. On a miss it
 * calls MandantPropertyData.Get, and it stores only rows whose Cache flag is set; other rows are
 * read again on each call. The typed getters go through the short overload, which fixes year 0 and
 * partner id "*".
 */
using System.Collections.Concurrent;
using System.Data;

namespace belnetor.Shared.Data
{
    /// <summary>
    /// Bietet die Möglichkeit Mandanten-Einstellungs-Daten zu lesen.
    /// </summary>
    public static class MandantPropertyManager
    {
        /// <summary>
        /// Nothing in this class removes or refreshes entries, so a cached value stays until the
        /// process ends, even if the row changes.
        /// </summary>
        private static ConcurrentDictionary<string, MandantPropertyItem> _cache = new ConcurrentDictionary<string, MandantPropertyItem>();

        private static string GetKey(IDbConnection conn, short manId, int propertyId, short jahr, string partnerId)
        {
            // Including the connection string keeps the same setting from different databases
            // apart. A null partnerId gives an empty last segment.
            return $"{conn.ConnectionString}:{manId}:{propertyId}:{jahr}:{partnerId}";
        }

        public static string GetValue(IDbConnection conn, IDbTransaction transaction, short manId, int propertyId, string defaultValue = null)
        {
            return GetValue(conn, transaction, manId, propertyId, 0, "*", defaultValue);
        }

        public static string GetValue(IDbConnection conn, IDbTransaction transaction, short manId, int propertyId, short jahr, string partnerId, string defaultValue = null)
        {
            var key = GetKey(conn, manId, propertyId, jahr, partnerId);
            MandantPropertyItem item;
            if (_cache.TryGetValue(key, out item))
            {
                // A cached item with a null Wert still counts as a hit and yields the caller's
                // default without a new read.
                return item.Wert ?? defaultValue;
            }

            var value = MandantPropertyData.Get(conn, manId, propertyId, jahr, partnerId, transaction);
            if (value != null && value.Cache)
                _cache.TryAdd(key, value);

            return value?.Wert ?? defaultValue;
        }

        public static int GetIntValue(IDbConnection conn, IDbTransaction transaction, short manId, int propertyId, int defaultValue = 0)
        {
            var value = GetValue(conn, transaction, manId, propertyId);
            int result;

            // Text that is null, empty or not an int, such as "1.5", falls back to defaultValue.
            if (int.TryParse(value, out result))
                return result;

            return defaultValue;
        }

        public static short GetShortValue(IDbConnection conn, IDbTransaction transaction, short manId, int propertyId, short defaultValue = 0)
        {
            var value = GetValue(conn, transaction, manId, propertyId);
            short result;

            if (short.TryParse(value, out result))
                return result;

            return defaultValue;
        }

        public static bool GetBoolValue(IDbConnection conn, IDbTransaction transaction, short manId, int propertyId, bool defaultValue = false)
        {
            var value = GetValue(conn, transaction, manId, propertyId);
            short result;

            // Only -1 means true, so "-1" gives true and "1" or "0" give false. Text such as
            // "true", which does not parse as a short, returns the default.
            if (short.TryParse(value, out result))
                return result == -1;

            return defaultValue;
        }
    }
}
