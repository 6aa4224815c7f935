/*
 * Adapts the shared belnetor.Data connection classes for the Sage side. DataConnection adds a
 * liveness probe, a typed shallow clone and DMS login fields. GlobalDataConnectionProvider reads
 * and saves the global connection and converts it to this subclass. DataConnectionProvider opens
 * the global connection for each call and loads, upserts or deletes the named connections stored
 * in it. Converted connections start with null DMS fields, since Convert copies only the base
 * properties it lists.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;

namespace belnetor.Shared.Data
{
    /// <summary>
    /// Settings of one database connection (belnetor.Data.DataConnection) as the Sage-side code names it.
    /// </summary>
    public class DataConnection : belnetor.Data.DataConnection
    {
        /// <summary>True when a connection to the database can be opened.</summary>
        public bool IsAlive()
        {
            try
            {
                // The connection is disposed in every case, and any exception while creating or
                // opening it becomes false instead of propagating.
                using (var conn = GetDbConnection())
                {
                    conn.Open();
                    return conn.State == ConnectionState.Open;
                }
            }
            catch (Exception)
            {
                return false;
            }
        }

        /// <summary>
        /// The new modifier hides the base Clone, so this typed copy is returned only when called
        /// through this type.
        /// </summary>
        public new DataConnection Clone() => (DataConnection)MemberwiseClone();

        /// <summary>Login of the company's DMS archive (030's DMS printing).</summary>
        public string DmsUser { get; set; }
        public string DmsPassword { get; set; }
    }

    public class DataConnectionEventArgs : EventArgs
    {
        public DataConnectionEventArgs(DataConnection connection) { Connection = connection; }
        public DataConnection Connection { get; }
    }

    /// <summary>
    /// The global (configuration) connection: the "belnetor.Data" settings file beside the binaries.
    /// </summary>
    public static class GlobalDataConnectionProvider
    {
        public static DataConnection Get()
        {
            var conn = belnetor.Data.DataConnectionProvider.GetGlobalConnection();
            // A missing global connection yields null rather than an empty object.
            return conn == null ? null : Convert(conn);
        }

        public static void Save(DataConnection conn) => belnetor.Data.DataConnectionProvider.SaveGlobalConnection(conn);

        /// <summary>
        /// Only the listed properties are copied; any other property of the source keeps its
        /// default on the new object.
        /// </summary>
        internal static DataConnection Convert(belnetor.Data.DataConnection c) => new DataConnection
        {
            Server = c.Server, Database = c.Database, User = c.User, Password = c.Password, Token = c.Token,
            Name = c.Name, Description = c.Description, ManId = c.ManId,
            OLDatabase = c.OLDatabase, OLUser = c.OLUser, OLPassword = c.OLPassword
        };
    }

    /// <summary>
    /// The named connections, stored in the global connection's database.
    /// </summary>
    public static class DataConnectionProvider
    {
        private static T WithGlobal<T>(Func<IDbConnection, T> action)
        {
            // Without a global connection every provider call fails here with the resource
            // message.
            var global = GlobalDataConnectionProvider.Get() ?? throw new InvalidOperationException(Properties.Resources.errGlobalConnectionNotDefined);
            using (var conn = global.GetDbConnection())
            {
                conn.Open();
                return action(conn);
            }
        }

        /// <summary>
        /// ToList forces the enumeration while the global connection is still open.
        /// </summary>
        public static IEnumerable<DataConnection> Get() => WithGlobal(conn => belnetor.Data.DataConnectionProvider.Get(conn).Select(GlobalDataConnectionProvider.Convert).ToList());

        /// <summary>
        /// The action returns 0 only to fit the generic helper's Func signature.
        /// </summary>
        public static void Save(DataConnection item) => WithGlobal(conn => { belnetor.Data.DataConnectionProvider.Upsert(conn, item); return 0; });

        public static void Delete(DataConnection item) => WithGlobal(conn => { belnetor.Data.DataConnectionProvider.Delete(conn, item); return 0; });
    }
}
