/*
 * Runs the shared jobs through a catalog built from the jobs' assembly. Each test gets its own
 * company database, seeded from a script in data and kept in a temporary folder that Dispose
 * removes. The SqlExecuter test checks the rows the procedure writes and the task log. The Email
 * tests rewrite the Email Port setting and attach the global connection to the same database file
 * before running the job. One Email test points the port at a local SMTP sink that stores each
 * mail as a file. The others use a port with no listener, or a token that is already cancelled.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using belnetor.GeplanteAufgaben.Extensibility;
using belnetor.GeplanteAufgaben.Shared;
using belnetor.Shared.Data;
using Dapper;
using Renlarex.OfficeLine.Engine;
using RenlarexHost;
using Xunit;

namespace GeplanteAufgaben.Tests
{
    /// <summary>The jobs of 185, started as the runner starts them: key, parameter string, Mandant of the host stand-in.</summary>
    public class SharedJobsTests : IDisposable
    {
        /// <summary>
        /// xUnit creates a new instance for each test, so each test gets its own folder and its own
        /// database file.
        /// </summary>
        private readonly string _dir = Path.Combine(Path.GetTempPath(), "tasks-" + Guid.NewGuid().ToString("N"));
        private readonly TaskHandlerCatalog _catalog = new TaskHandlerCatalog();
        /// <summary>
        /// Set only by StartSmtpSink. Dispose stops the process if it is still running.
        /// </summary>
        private Process _sink;

        /// <summary>The global connection's settings file (ConnectionsManager reads it when first used).</summary>
        private static readonly string GlobalSettings = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "belnetor.Data");

        public SharedJobsTests()
        {
            // Clears a settings file left by an earlier test before this test attaches its own
            // global connection. File.Delete does not throw when the file is absent.
            File.Delete(GlobalSettings);
            Directory.CreateDirectory(_dir);
            _catalog.Add(typeof(EmailSenderJob).Assembly);
        }

        public void Dispose()
        {
            // The sink is killed before the folder is deleted, because it writes its mail files
            // inside _dir.
            if (_sink != null && !_sink.HasExited) _sink.Kill();
            File.Delete(GlobalSettings);
            Directory.Delete(_dir, true);
        }

        private Mandant Open(string seed)
        {
            Bootstrap.BoostrapDapper(); // the ERP's booleans (-1/0), as 029's handler registers them on company open
            // Company number 123 is what the SqlExecuter test expects to find in the procedure's
            // rows.
            return HostSession.Open(Path.Combine(_dir, "erp.db"), 123, new[] { Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", seed) });
        }

        private void Run(Mandant man, string key, string parameter) =>
            _catalog.Run(key, parameter, man, man.Id, man.MainDevice.ConnectionAdoNet.RealConnection, CancellationToken.None, null);

        [Fact]
        public void SqlExecuter_runs_the_procedure_for_the_company_and_logs_the_run()
        {
            using (var man = Open("SqlExecuter.sql"))
            {
                // The parameter names the procedure and a timeout. The assert expects exactly one
                // row, carrying 123, the number this company was opened with.
                Run(man, "SqlExecuter", "sql:=abaTestAufrufSchreiben;timeout:=30");

                var conn = man.MainDevice.ConnectionAdoNet.RealConnection;
                Assert.Equal(new short[] { 123 }, conn.Query<short>("SELECT Mandant FROM abaTestAufruf"));
                Assert.Equal(new[] { "Start", "Fortschritt", "Ende" },
                             conn.Query<string>("SELECT Status FROM abaGeplanteAufgabenLog WHERE TaskKey = 'SqlExecuter' ORDER BY ID"));
            }
        }

        [Fact]
        public void Email_sends_the_queued_mail_and_marks_it_sent()
        {
            int port = FreePort();
            StartSmtpSink(port);
            using (var man = Open("Email.sql"))
            {
                var conn = man.MainDevice.ConnectionAdoNet.RealConnection;
                // Points the mail settings at the sink. The port is stored as text in the
                // configuration table.
                conn.Execute("UPDATE abaSysConfig SET Value = @Port WHERE Tree = 'Email' AND Property = 'Port'", new { Port = port.ToString() });
                // The global connection is attached to this company's database file.
                ConnectionsManager.Instance.AttachGlobalConnection(new DataConnection { Database = man.MainDevice.DatabaseFile });

                Run(man, "Email", "");

                var mail = File.ReadAllText(Directory.GetFiles(Path.Combine(_dir, "mail")).Single());
                Assert.Contains("To: lager@example.test", mail);
                Assert.Contains("Subject: Belegfreigabe: Kommissionierlager", mail);
                Assert.Contains("Bitte Lager 4 auffuellen; Verursacher: sa (E-Mail: erp@example.test)", mail);
                var row = conn.QuerySingle("SELECT IstGesendet, IstFehlgeschlagen, GesendetDatum FROM abaMailVersand");
                Assert.Equal(-1, (int)row.IstGesendet);
                Assert.Equal(0, (int)row.IstFehlgeschlagen);
                Assert.NotNull(row.GesendetDatum);
            }
        }

        [Fact]
        public void Email_marks_a_mail_failed_with_the_reason_when_the_server_is_unreachable()
        {
            using (var man = Open("Email.sql"))
            {
                var conn = man.MainDevice.ConnectionAdoNet.RealConnection;
                // The port was free a moment ago and nothing listens on it, so the send fails. The
                // mail is marked failed, and its Meldungen column holds the reason.
                conn.Execute("UPDATE abaSysConfig SET Value = @Port WHERE Tree = 'Email' AND Property = 'Port'", new { Port = FreePort().ToString() });
                ConnectionsManager.Instance.AttachGlobalConnection(new DataConnection { Database = man.MainDevice.DatabaseFile });

                Run(man, "Email", "");

                var row = conn.QuerySingle("SELECT IstGesendet, IstFehlgeschlagen, Meldungen FROM abaMailVersand");
                Assert.Equal(0, (int)row.IstGesendet);
                Assert.Equal(-1, (int)row.IstFehlgeschlagen);
                Assert.False(string.IsNullOrEmpty((string)row.Meldungen));
            }
        }

        [Fact]
        public void Email_sends_nothing_more_once_the_task_is_cancelled()
        {
            using (var man = Open("Email.sql"))
            {
                var conn = man.MainDevice.ConnectionAdoNet.RealConnection;
                conn.Execute("UPDATE abaSysConfig SET Value = @Port WHERE Tree = 'Email' AND Property = 'Port'", new { Port = FreePort().ToString() });
                ConnectionsManager.Instance.AttachGlobalConnection(new DataConnection { Database = man.MainDevice.DatabaseFile });

                // The token is cancelled before the run starts. The queued mail ends up with both
                // flags still 0: it was neither sent nor marked failed.
                _catalog.Run("Email", "", man, man.Id, conn, new CancellationToken(true), null);

                var row = conn.QuerySingle("SELECT IstGesendet, IstFehlgeschlagen FROM abaMailVersand");
                Assert.Equal(0, (int)row.IstGesendet);
                Assert.Equal(0, (int)row.IstFehlgeschlagen);
            }
        }

        private static int FreePort()
        {
            // Port 0 lets the operating system pick a free loopback port. The listener is stopped
            // right away, so the port is likely, but not certain, to still be free when it is
            // used.
            var l = new TcpListener(IPAddress.Loopback, 0);
            l.Start();
            int port = ((IPEndPoint)l.LocalEndpoint).Port;
            l.Stop();
            return port;
        }

        /// <summary>Postfix's smtp-sink on 127.0.0.1 (no AUTH offered), writing each mail it gets into a file.</summary>
        private void StartSmtpSink(int port)
        {
            var dir = Path.Combine(_dir, "mail");
            Directory.CreateDirectory(dir);
            // Opens both folders to all users, because the sink is switched to nobody when the
            // tests run as root.
            Process.Start("chmod", "777 " + _dir + " " + dir).WaitForExit();
            var user = Environment.UserName == "root" ? "-u nobody " : "";
            // The -d template names each stored mail by the time of its arrival. The last argument
            // is the sink's listen backlog.
            _sink = Process.Start(new ProcessStartInfo("/usr/sbin/smtp-sink", $"-a {user}-d {dir}/%H%M%S. 127.0.0.1:{port} 10") { UseShellExecute = false });
            // Polls up to 50 times at 100 ms intervals, about five seconds, until a TCP connection
            // to the sink succeeds.
            for (int i = 0; i < 50; i++)
            {
                try
                {
                    using (new TcpClient("127.0.0.1", port)) return;
                }
                catch (SocketException)
                {
                    Thread.Sleep(100);
                }
            }
            // Reached only when none of the 50 attempts connected.
            throw new TimeoutException("smtp-sink did not start");
        }
    }
}
