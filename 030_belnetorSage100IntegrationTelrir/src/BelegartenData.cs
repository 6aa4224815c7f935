/*
 * Loads the sales and purchase document types as dictionaries keyed by Kennzeichen and caches them
 * per database connection string. The whole-table overloads read the table and refresh the cache.
 * The single-type overloads pick one entry or throw, and ValidateBelegart filters a caller's codes
 * against the cached types.
 */
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using belnetor.Sage100.Integration.Data;
using belnetor.Shared.Data;
using belnetor.Sage100.Integration.Telrirel.Properties;
using Renlarex.OfficeLine.Wawi.Tools;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Data;
using JetBrains.Annotations;
using belnetor.Sage100.Integration.Print;

namespace belnetor.Sage100.Integration.Telrirel
{
    /// <summary>
    /// Some methods to encapsulate basic data-access for certain tables
    /// </summary>
    [PublicAPI]
    public static class BelegartenData
    {
        /// <summary>
        /// Keyed by connection string with no Mandant in the query, so every Mandant on the same
        /// database shares one entry. Entries are swapped whole through the ConcurrentDictionary,
        /// and the inner Dictionary itself is returned, so callers share the cached instance.
        /// </summary>
        private static readonly ConcurrentDictionary<string, Dictionary<string, BelegartVerkaufItem>> _cacheBelArtenVk = new ConcurrentDictionary<string, Dictionary<string, BelegartVerkaufItem>>();
        private static readonly ConcurrentDictionary<string, Dictionary<string, BelegartEinkaufItem>> _cacheBelArtenEk = new ConcurrentDictionary<string, Dictionary<string, BelegartEinkaufItem>>();

        public static Dictionary<string, BelegartVerkaufItem> GetVk(Mandant man, bool cache = false)
        {
            Dictionary<string, BelegartVerkaufItem> dict;
            var connString = man.MainDevice.RealConnection().ConnectionString;
            // Without cache the table is always read, and the fresh result still replaces the
            // cached entry below.
            if (cache)
            {
                if (_cacheBelArtenVk.TryGetValue(connString, out dict))
                    return dict;
            }
            var sql = "select * from KHKVKBelegarten with (readuncommitted) ";
            // ToDictionary throws when two rows share a Kennzeichen. The query runs within the
            // device's RealTransaction.
            dict = man.MainDevice.RealConnection().QueryWithUserFields<BelegartVerkaufItem>(sql, null, man.MainDevice.RealTransaction())
                .ToDictionary(b => b.Kennzeichen, b => b);
            // AddOrUpdate stores dict whether or not a key exists, and any old value is discarded.
            _cacheBelArtenVk.AddOrUpdate(connString, dict, (key, oldValue) => dict);
            return dict;
        }

        /// <summary>
        /// Purchase counterpart of GetVk, with the same cache rules.
        /// </summary>
        public static Dictionary<string, BelegartEinkaufItem> GetEk(Mandant man, bool cache = false)
        {
            Dictionary<string, BelegartEinkaufItem> dict;
            var connString = man.MainDevice.RealConnection().ConnectionString;
            if (cache)
            {
                if (_cacheBelArtenEk.TryGetValue(connString, out dict))
                    return dict;
            }
            var sql = "select * from KHKEKBelegarten with (readuncommitted) ";
            dict = man.MainDevice.RealConnection().QueryWithUserFields<BelegartEinkaufItem>(sql, null, man.MainDevice.RealTransaction())
                .ToDictionary(b => b.Kennzeichen, b => b);
            _cacheBelArtenEk.AddOrUpdate(connString, dict, (key, oldValue) => dict);
            return dict;
        }

        public static BelegartVerkaufItem GetVk(Mandant man, string kennzeichen, bool cache = false)
        {
            var dbBelArten = GetVk(man, cache);
            // The lookup uses the Dictionary's default comparer, so the code must match exactly,
            // including case. A missing code throws a plain Exception with the ErrorInitBelegart
            // message.
            if (dbBelArten.ContainsKey(kennzeichen))
                return dbBelArten[kennzeichen];
            else
                throw new System.Exception(string.Format(Resources.ErrorInitBelegart, kennzeichen));
        }

        public static BelegartEinkaufItem GetEk(Mandant man, string kennzeichen, bool cache = false)
        {
            var dbBelArten = GetEk(man, cache);
            if (dbBelArten.ContainsKey(kennzeichen))
                return dbBelArten[kennzeichen];
            else
                throw new System.Exception(string.Format(Resources.ErrorInitBelegart, kennzeichen));
        }

        /// <summary>
        /// Prüfen, ob die von der Schnittstelle gelieferten Belegarten gültig sind
        /// </summary>
        /// <param name="man"></param>
        /// <param name="erfassungsart"></param>
        /// <param name="belegarten">Liste der zu prüfenden Belegarten</param>
        /// <returns>Liste der in der Datebnbank vorhandenen Belegarten</returns>
        public static List<string> ValidateBelegart(Mandant man,
                                                    Erfassungsart erfassungsart,
                                                    List<string> belegarten)
        {
            // Always uses the cache, so only the first call per connection string reads the table.
            // Database codes are upper-cased while the input list is compared as given, so only
            // input codes in upper case can match. The result keeps database order and drops input
            // codes with no database entry. Example: database {"RE","LS"} with input {"RE","re"}
            // yields {"RE"}.
            List<string> dbBelegarten = erfassungsart == Erfassungsart.Bestellung
                                            ? GetEk(man, cache: true).Select(b => b.Value.Kennzeichen.ToUpper()).ToList()
                                            : GetVk(man, cache: true).Select(b => b.Value.Kennzeichen.ToUpper()).ToList();
            return dbBelegarten.Where(b => belegarten.Contains(b)).ToList();
        }
    }
}
