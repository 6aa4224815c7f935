/*
 * Starts a ScaleStandIn on free loopback ports and creates a throwaway SQLite file holding the
 * abaWaage and abaWaageProtokoll tables. It then builds scale 1 through WaageProviderFactory from
 * its stored row. Tests change the scale's Load, Tare and Silent through Scale and talk to it
 * through Waage. Dispose stops the server and deletes the file.
 */
using System;
using System.IO;
using System.Net;
using System.Net.Sockets;
using belnetor.Stubs.WaageStandIn;
using belnetor.Waage.Core;
using Microsoft.Data.Sqlite;

namespace Waage.Tests
{
    /// <summary>
    /// A stand-in scale on a free port plus a SQLite file holding its abaWaage row; the Waage is
    /// made by WaageProviderFactory from that row, as the program does.
    /// </summary>
    public sealed class ScaleRig : IDisposable
    {
        /// <summary>
        /// Provider names as stored in abaWaage.ProviderName: assembly name, comma, full type name.
        /// </summary>
        public const string Bosche = "belnetor.Waage.Bosche, belnetor.Waage.Bosche.MCITCPIPProvider";
        public const string Kern = "belnetor.Waage.Kern, belnetor.Waage.Kern.KernTCPIPProvider";
        public const string KernKxs = "belnetor.Waage.Kern, belnetor.Waage.Kern.KernTcpIpKxsTmProvider";
        public const string Mettler = "belnetor.Waage.MettlerToledo, belnetor.Waage.MettlerToledo.ICSS4__ICS6__TCPIPProvider";
        public const string Rhewa = "belnetor.Waage.Rhewa, belnetor.Waage.Rhewa.TCPIPProvider";
        public const string S7 = "belnetor.Waage.S7, belnetor.Waage.S7.S7TCPIPProvider";

        /// <summary>
        /// Each rig gets its own database file, so no two rigs share rows.
        /// </summary>
        private readonly string _dbFile = Path.Combine(Path.GetTempPath(), "waage-" + Guid.NewGuid().ToString("N") + ".db");

        public ScaleStandIn Scale { get; }
        public SqliteConnection Connection { get; }
        public belnetor.Waage.Core.Waage Waage { get; }

        static ScaleRig()
        {
            // Initialises the native SQLite bundle once, before the first connection of any rig.
            SQLitePCL.Batteries_V2.Init();
        }

        public ScaleRig(string protocol, string providerName, decimal load)
        {
            // The "s7" protocol needs two free ports, the given one and port + 1.
            int port = FreePort(protocol == "s7");
            Scale = new ScaleStandIn(protocol, port) { Load = load };
            Scale.Start();
            Connection = new SqliteConnection("Data Source=" + _dbFile);
            // The table scripts come from the sql folder beside the test assembly.
            Execute(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "sql", "abaWaage.sql")));
            Execute(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "sql", "abaWaageProtokoll.sql")));
            // Scale 1 is active (-1), has a 2000 ms timeout and points at the server's port; the
            // factory then reads this row back.
            AddWaage(1, "Waage 1", providerName, $"IPAddress=127.0.0.1;Port={port};Timeout=2000;WaageNummer=1", -1);
            Waage = WaageProviderFactory.GetWaage("test", Connection, 1, 1);
        }

        public void AddWaage(int waageId, string name, string providerName, string connectionString, short aktiv)
        {
            // Every row belongs to Mandant 1, with a maximum weight of 30 and the unit 'kg'.
            Execute("INSERT INTO abaWaage (Mandant, WaageId, Waage, ProviderName, ConnectionString, MaxGewicht, Masseeinheit, Aktiv) " +
                    "VALUES (1, @id, @name, @prov, @conn, 30, 'kg', @aktiv)",
                ("@id", waageId), ("@name", name), ("@prov", providerName), ("@conn", connectionString), ("@aktiv", aktiv));
        }

        public object Scalar(string sql)
        {
            // The shared connection is opened and closed around each command, so it stays closed
            // between calls.
            Connection.Open();
            try
            {
                using (var cmd = Connection.CreateCommand())
                {
                    cmd.CommandText = sql;
                    return cmd.ExecuteScalar();
                }
            }
            finally { Connection.Close(); }
        }

        private void Execute(string sql, params (string, object)[] prms)
        {
            Connection.Open();
            try
            {
                using (var cmd = Connection.CreateCommand())
                {
                    cmd.CommandText = sql;
                    // Parameter names carry their '@' prefix, as in the SQL text.
                    foreach (var (name, value) in prms)
                        cmd.Parameters.AddWithValue(name, value);
                    cmd.ExecuteNonQuery();
                }
            }
            finally { Connection.Close(); }
        }

        public static int FreePort(bool pair = false)
        {
            while (true)
            {
                // Port 0 lets the system pick a free port; the listener is stopped at once to
                // release that port.
                var l = new TcpListener(IPAddress.Loopback, 0);
                l.Start();
                int port = ((IPEndPoint)l.LocalEndpoint).Port;
                l.Stop();
                // For a pair, port + 1 must also bind; if it is taken, the SocketException sends
                // the loop back to search for a new port.
                if (!pair) return port;
                try
                {
                    var next = new TcpListener(IPAddress.Loopback, port + 1);
                    next.Start();
                    next.Stop();
                    return port;
                }
                catch (SocketException) { }
            }
        }

        public void Dispose()
        {
            Scale.Dispose();
            Connection.Dispose();
            // Clearing the pools drops pooled handles to the file so that it can be deleted; a
            // failed delete is ignored.
            SqliteConnection.ClearAllPools();
            try { File.Delete(_dbFile); } catch (IOException) { }
        }
    }
}
