/*
 * Builds one isolated ERP company per test. The rig seeds a database once into a shared template
 * file and copies it for each rig. It also runs a scale server on a free loopback port and an FTP
 * server rooted in the rig's own temp folder, then opens a session on the copied database. The
 * connection strings of scales 1 and 3 are then pointed at these local servers, and scale 3 also
 * gets the transfer folder and an FTP path. Dispose closes the session and both servers before
 * deleting the folder.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Net.Sockets;
using belnetor.Sage100.Integration.Data;
using belnetor.Stubs.WaageStandIn;
using Dapper;
using RenlarexHost;
using Renlarex.OfficeLine.Engine;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace WaageErp.Tests
{
    /// <summary>A company with the scales of data/ (1 and 3: Mettler, 2: Kern KXS), the weighing log, FA 2001/2002 and the
    /// checkweigher's command queue; scale 3 points at a Mettler stand-in, at the checkweigher's FTP stand-in over
    /// Ftp/ and at the transfer folder Transfer/ of this rig.</summary>
    public sealed class WaageErpRig : IDisposable
    {
        private static readonly string[] Seeds = { "waage-terminal.sql", "waage-protokoll.sql", "waage-verpackv.sql" };

        /// <summary>
        /// Lazy runs database creation and the three seed scripts once per test run. Every rig
        /// copies the result, so each test starts from the same data without seeding again.
        /// </summary>
        private static readonly Lazy<string> Template = new Lazy<string>(() =>
        {
            var file = Path.Combine(Path.GetTempPath(), "waageerp-template-" + Guid.NewGuid().ToString("N") + ".db");
            HostSession.CreateDatabase(file, 1, HostSession.DefaultUser);
            HostSession.Seed(file, Array.ConvertAll(Seeds, s => Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", s)));
            return file;
        });

        public string Dir { get; } = Path.Combine(Path.GetTempPath(), "waageerp-" + Guid.NewGuid().ToString("N"));
        public string Transfer => Path.Combine(Dir, "transfer");
        public string FtpFolder => Path.Combine(Dir, "ftp", "linie1");
        public ScaleStandIn Scale { get; }
        public FtpStandIn Ftp { get; }
        public Mandant Man { get; }

        public WaageErpRig()
        {
            Directory.CreateDirectory(Transfer);
            Directory.CreateDirectory(FtpFolder);
            // The upload reads its folders lower-cased (written for the Windows file system): a link stands for the
            // case-insensitive lookup of the folder SaveOrdersOut creates.
            Directory.CreateDirectory(Path.Combine(Transfer, "WaageUpload"));
            // Requires an ln command on the host. WaitForExit makes sure the link exists before
            // any upload goes through it.
            Process.Start("ln", "-s WaageUpload \"" + Path.Combine(Transfer, "waageupload") + "\"").WaitForExit();
            Scale = new ScaleStandIn("mettler", FreePort()) { Load = 2.054m };
            Scale.Start();
            // Port 0 lets the FTP server pick its own port, which is read back through Ftp.Port
            // for scale 3's connection string. The user and password waage match the FtpUser and
            // FtpPass set there.
            Ftp = new FtpStandIn(0, Path.Combine(Dir, "ftp"), "waage", "waage");
            Ftp.Start();
            var file = Path.Combine(Dir, "erp.db");
            File.Copy(Template.Value, file);
            Man = HostSession.Open(file, 1, null, HostSession.DefaultUser);
            Conn.Execute("UPDATE abaWaage SET TransferPath = @t, ConnectionString = @c WHERE WaageId = 3",
                new { t = Transfer, c = $"IPAddress=127.0.0.1;Port={Scale.Port};Timeout=3000;WaageNummer=3;FtpPath=ftp://127.0.0.1:{Ftp.Port}/linie1;FtpUser=waage;FtpPass=waage" });
            Conn.Execute("UPDATE abaWaage SET ConnectionString = @c WHERE WaageId = 1",
                new { c = $"IPAddress=127.0.0.1;Port={Scale.Port};Timeout=3000;WaageNummer=1" });
        }

        public System.Data.IDbConnection Conn => Man.MainDevice.RealConnection();

        public belnetor.Waage.Core.Waage Waage(int id) => belnetor.Waage.Core.WaageProviderFactory.GetWaage(Man.Benutzer.Name, Conn, Man.Id, id);

        public static string Data(string file) => Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", file);

        /// <summary>
        /// Binding to port 0 makes the system pick a free port; the port is read and the listener
        /// is released, so the scale server can bind that number.
        /// </summary>
        private static int FreePort()
        {
            var l = new TcpListener(IPAddress.Loopback, 0);
            l.Start();
            var port = ((IPEndPoint)l.LocalEndpoint).Port;
            l.Stop();
            return port;
        }

        public void Dispose()
        {
            // The session is closed before the folder holding its database file is deleted.
            Man.Dispose();
            Scale.Dispose();
            Ftp.Dispose();
            // Only IOException during cleanup is swallowed, so a file that is still held open does
            // not fail a test that already passed.
            try { Directory.Delete(Dir, true); } catch (IOException) { }
        }
    }
}
