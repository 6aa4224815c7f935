/*
 * Stores and reads the MDE auto-processing settings of one connection as two rows in the
 * configuration store, both reached through the global connection. Entries are kept as a JSON
 * dictionary keyed by "kennzeichen:erfasser", and document types are kept as a comma-separated
 * list. Every change reads the whole dictionary, edits it in memory and writes all of it back. The
 * lookup by code and recorder lets "*" act as a wildcard on either field.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using belnetor.Shared.Configuration;
using belnetor.Shared.Data;
using Newtonsoft.Json;
using NLog;

namespace belnetor.Mde
{
    public static class AutoVerarbeitenConfigData
    {
        private static readonly Logger logger = LogManager.GetCurrentClassLogger();

        private const string Token = "Mde";
        private const string Property = "MdeAutoVerarbeiten";
        private const string PropertyBelegarten = Property + "Belegarten";

        /// <summary>
        /// Builds the dictionary key, for example "LS" and "Max" give "LS:Max"; both save paths and
        /// Delete must use this same format.
        /// </summary>
        private static string ItemKey(string kennzeichen, string erfasser) => kennzeichen + ":" + erfasser;

        public static Dictionary<string, AutoVerarbeitenConfigItem> Get(string connectionName)
        {
            var globalConn = ConnectionsManager.Instance.GlobalConnection;
            var cdb        = new ConfigDataDb();

            var configItem = cdb.Get(globalConn.GetDbConnection(), connectionName, Token, Property);

            // A JSON value that cannot be deserialized is not treated like a missing row; it
            // throws, with the parse error as inner exception.
            if (configItem == null) return new(); // no config yet? no problem, empty result

            try
            {
                return JsonConvert.DeserializeObject<Dictionary<string, AutoVerarbeitenConfigItem>>(configItem.Value);
            }
            catch (Exception e)
            {
                throw new InvalidCastException("Invalid MdeAutoverarbeiten config! Connection: '" + connectionName + "'", e);
            }
        }

        public static AutoVerarbeitenConfigItem Get(string connectionName, string mdeKennzeichen, string mdeErfasser)
        {
            // Matching uses each entry's own fields rather than its dictionary key, and an entry
            // matches when a field equals "*" or the given value.
            var searchKennzeichen = new[] { "*", mdeKennzeichen };
            var searchErfasser    = new[] { "*", mdeErfasser };

            var matching = Get(connectionName).Values
               .Where(c => searchKennzeichen.Contains(c.MdeBelegKennzeichen) && searchErfasser.Contains(c.MdeErfasser));

            // Descending order puts a given value ahead of "*" whenever that value sorts after
            // "*". For "LS"/"Max" with entries "*:*", "LS:*" and "LS:Max", the entry "LS:Max" wins
            // and "LS:*" comes next.
            var config = matching
               .OrderByDescending(c => c.MdeBelegKennzeichen)
               .ThenByDescending(c => c.MdeErfasser)
               .FirstOrDefault();

            if (config is null)
            {
                logger.Info("No config found for Belegkennzeichen '" + mdeKennzeichen + "' and Erfasser '" + mdeErfasser + "'");
                return null;
            }

            // A missing report or printer is only logged; the entry is still returned.
            if (string.IsNullOrWhiteSpace(config.MdeZielBericht)) logger.Info("No Report defined in config: '" + mdeKennzeichen + ":" + mdeErfasser + "'");
            if (string.IsNullOrWhiteSpace(config.MdeZielDrucker)) logger.Info("No Printer defined in config: '" + mdeKennzeichen + ":" + mdeErfasser + "'");

            return config;
        }

        public static void Delete(string connName, string kennzeichen, string erfasser)
        {
            var items = Get(connName);

            var itemKey = ItemKey(kennzeichen, erfasser);

            // An absent key leaves the store untouched, so nothing is written.
            if (!items.ContainsKey(itemKey)) return;

            items.Remove(itemKey);

            Save(connName, items);
        } 

        public static void Save(string connectionName, Dictionary<string, AutoVerarbeitenConfigItem> items)
        {
            var globalConn = ConnectionsManager.Instance.GlobalConnection;
            var cdb        = new ConfigDataDb();

            // When no row exists yet, a new one is created with the connection name as its tree.
            var configItem = cdb.Get(globalConn.GetDbConnection(), connectionName, Token, Property) ?? new()
            {
                Tree     = connectionName,
                Token    = Token,
                Property = Property
            };

            // The stored value is replaced as a whole, so entries left out of items are dropped.
            configItem.Value = JsonConvert.SerializeObject(items);

            cdb.Save(globalConn.GetDbConnection(), configItem);
        }

        public static void Save(string connectionName, AutoVerarbeitenConfigItem configItem)
        {
            var items = Get(connectionName);

            // The key comes from the item's fields, so saving an entry with the same code and
            // recorder replaces the earlier one.
            var itemKey = ItemKey(configItem.MdeBelegKennzeichen, configItem.MdeErfasser);

            if (items.ContainsKey(itemKey)) items.Remove(itemKey);

            items.Add(itemKey, configItem);

            Save(connectionName, items);
        }

        public static string[] GetBelegartenFilter(string connectionName)
        {
            var globalConn = ConnectionsManager.Instance.GlobalConnection;
            var cdb        = new ConfigDataDb();

            var configItem = cdb.Get(globalConn.GetDbConnection(), connectionName, Token, PropertyBelegarten);

            if (configItem == null) return new string[0]; // no config yet? no problem, empty result

            try
            {
                // Each element is trimmed and empty ones are kept, so "LS, ,RE" gives "LS", "" and
                // "RE".
                return configItem.Value.Split(',')
                   .Select(el => el.Trim())
                   .ToArray();
            }
            catch (Exception e)
            {
                throw new InvalidCastException("Invalid MdeAutoverarbeiten config! Connection: '" + connectionName + "'", e);
            }
        }

        public static void SaveBelegartenFilter(string connectionName, string[] belegarten)
        {
            var globalConn = ConnectionsManager.Instance.GlobalConnection;
            var cdb        = new ConfigDataDb();

            var configItem = cdb.Get(globalConn.GetDbConnection(), connectionName, Token, PropertyBelegarten) ?? new()
            {
                Tree     = connectionName,
                Token    = Token,
                Property = PropertyBelegarten
            };

            // Elements are joined without escaping, so an element that contains a comma is read
            // back as two elements.
            configItem.Value = string.Join(",", belegarten);

            cdb.Save(globalConn.GetDbConnection(), configItem);
        }
    }
}
