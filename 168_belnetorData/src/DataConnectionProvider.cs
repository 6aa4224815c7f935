using Dapper;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Text.Json;
using System.IO;
using belnetor.Data.Configuration;

namespace belnetor.Data
{
    /// <summary>
    /// Class to store/retrieve database conneciton to the application database
    /// </summary>
    public static class DataConnectionProvider
    {
        /// <summary>
        /// The same passphrase encrypts the rows in abaSysConfig and the global settings file.
        /// Changing it makes both unreadable.
        /// </summary>
        private const string encrypt_pass = "<config-encryption-passphrase>";

        /// <summary>
        /// Gets all database connections factories
        /// </summary>
        /// <param name="conn">Open Database connection</param>
        /// <param name="trans">Database transaction</param>
        /// <returns>Database connection factories or empty list</returns>
        public static IEnumerable<DataConnection> Get(IDbConnection conn, IDbTransaction trans = null)
        {
            // Each stored connection is one row, keyed by Property (the connection Name). Value
            // holds Base64 of the encrypted JSON.
            string qry = $"select Property, Value from abaSysConfig where Tree = 'DataConnection' and Token = 'Connection'";

            // Decryption blocks synchronously. A row that cannot be decoded or decrypted throws
            // while the sequence is being enumerated, and it stops the whole result.
            return conn.Query<PropVal>(qry, null, trans).Select(f => JsonSerializer.Deserialize<DataConnection>(new StringEncryptionService().DecryptAsync(Convert.FromBase64String(f.Value), encrypt_pass).GetAwaiter().GetResult()));
        }

        /// <summary>
        /// Create/Update database connection
        /// </summary>
        /// <param name="conn">Open Database connection</param>
        /// <param name="item">Database connection</param>
        /// <param name="trans">Database transaction</param>
        public static void Upsert(IDbConnection conn, DataConnection item, IDbTransaction trans = null)
        {
            // Every property without JsonIgnore is serialized, including Password and OLPassword,
            // so the whole record is encrypted.
            var jsval = JsonSerializer.Serialize(item);
            jsval = Convert.ToBase64String(new StringEncryptionService().EncryptAsync(jsval, encrypt_pass).GetAwaiter().GetResult());

            // Update first and insert only when no row matched, both in one batch. This avoids
            // needing a unique constraint, but two concurrent callers can both insert.
            string qry = "update abaSysConfig set Value = @val where Tree = 'DataConnection' and Token = 'Connection' and Property = @connName; if (@@ROWCOUNT = 0) begin insert into abaSysConfig (Tree, Token, Property, Value) values ('DataConnection', 'Connection', @connName, @val) end";

            // item.Name is the key. A Name that comes out empty while Database is blank would
            // store or overwrite a row under an empty key.
            conn.Execute(qry, new { connName = item.Name, val = jsval }, trans);
        }

        /// <summary>
        /// Delete database connection
        /// </summary>
        /// <param name="conn">Open Database connection</param>
        /// <param name="item">Database connection</param>
        /// <param name="trans">Database transaction</param>
        public static void Delete(IDbConnection conn, DataConnection item, IDbTransaction trans = null)
        {
            // Deletes by Name only. If the Name has changed since the connection was saved,
            // nothing is deleted.
            string qry = "delete from abaSysConfig where Tree = 'DataConnection' and Token = 'Connection' and Property = @connName";

            conn.Execute(qry, new { connName = item.Name }, trans);
        }

        /// <summary>
        /// Load connection settings of the common database
        /// </summary>
        /// <returns>common connection settings</returns>
        public static DataConnection GetGlobalConnection()
        {
            // The file sits next to the application binaries, and its raw bytes are the encrypted
            // JSON with no Base64 layer.
            var settings_file = Path.Combine(AppContext.BaseDirectory, "belnetor.Data");
            if (File.Exists(settings_file))
            {
                return JsonSerializer.Deserialize<DataConnection>(new StringEncryptionService().DecryptAsync(File.ReadAllBytes(settings_file), encrypt_pass).GetAwaiter().GetResult());
            }
            // A missing file gives null, not an empty setting.
            return null;
        }

        /// <summary>
        /// Save common connection settings
        /// </summary>
        /// <param name="globalConnection">connection settings</param>
        public static void SaveGlobalConnection(DataConnection globalConnection)
        {
            var settings_file = Path.Combine(AppContext.BaseDirectory, "belnetor.Data");
            var settings_content = new StringEncryptionService().EncryptAsync(JsonSerializer.Serialize(globalConnection), encrypt_pass).GetAwaiter().GetResult();
            // Overwrites the whole file. The process needs write access to the application
            // directory.
            File.WriteAllBytes(settings_file, settings_content);
        }


        /// <summary>
        /// Maps the two selected columns for Dapper. Only Value is used.
        /// </summary>
        private class PropVal
        {
            public string Property { get; set; } = "";
            public string Value { get; set; } = "";
        }
    }
}
