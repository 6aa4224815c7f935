/*
 * Runs the label server extension end to end over a pseudo-terminal pair. socat creates two linked
 * ptys: the first is written into a generated serial-port config for the extension, and the test
 * writes and reads the second as the scanner. The app server runs under mono with a preload
 * library and a print folder, and its stdout and stderr are gathered into a log that is polled
 * until the server reports it is running. After the scanner's command and its two replies are
 * checked, both processes are killed in finally, and only then is the database file reopened to
 * check the pallet, its position and its print batch row.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Text;
using System.Threading.Tasks;
using belnetor.Sage100.Integration.Data;
using RenlarexHost;
using Xunit;

namespace RenrozoPaletten.Tests
{
    /// <summary>091's label server extension, started by the app server stand-in (stubs/AppServer) on a pseudo-terminal pair.</summary>
    public class AppServerJobTests
    {
        /// <summary>
        /// This name is used twice, as HostAssemblyName in the serial-port config and as the DLL
        /// file passed to the app server, so the two places always agree.
        /// </summary>
        private const string Host = "belnetor.Sage100.Wawi.RENROZO.Etikettierung.Host";

        // RNZ-30: the scanner at work place AP07 sends "AP07START" on the serial port: the server answers
        // "AP07START_WAIT" at once, creates a shipping unit of 24 K-100 for order 5001 started there, prints it, and answers "AP07START_OK".
        [Fact]
        public async Task ScannerAnPort_ErzeugtVersandeinheitUndAntwortet()
        {
            // Walks up from the test output folder until it finds the folder holding belnetor.sln.
            // If no such folder exists, root becomes null and Path.Combine throws.
            var root = AppDomain.CurrentDomain.BaseDirectory;
            while (!File.Exists(Path.Combine(root, "belnetor.sln"))) root = Path.GetDirectoryName(root);
            // The app server's Debug net48 build output, which has to be built before this test
            // runs.
            var server = Path.Combine(root, "stubs", "AppServer", "bin", "Debug", "net48");
            // A fresh copy of the template plus this scenario's seed. The server reaches this file
            // through the connection named "rnz30".
            var file = PalDatabase.NewFile();
            HostSession.Seed(file, new[] { Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", "rnz30-seed.sql") });

            // socat's output callback fills this on another thread, hence the lock. ptys[0] goes
            // to the server, ptys[1] to the scanner side.
            var ptys = new List<string>();
            // With -d -d socat logs each device as a line containing "PTY is " and then the path,
            // and the 7 skips exactly that marker. raw,echo=0 stops the ttys from echoing or
            // translating the bytes.
            var socat = Start("socat", "-d -d pty,raw,echo=0 pty,raw,echo=0", null, null, line => { if (line.Contains("PTY is ")) lock (ptys) ptys.Add(line.Substring(line.IndexOf("PTY is ") + 7)); });
            // Declared before try so finally can kill it whatever assertion fails.
            Process appServer = null;
            var log = new StringBuilder();
            try
            {
                // Polls every 50 ms for up to 10 s until both device paths are known.
                Assert.True(await Within(Task.Run(async () => { while (ptys.Count < 2) await Task.Delay(50); }), 10000), "socat gave no pty pair");
                // A unique temp folder, so the config written beside the copied DLLs does not
                // touch the build output.
                var plugin = Path.Combine(Path.GetTempPath(), "rnz30-" + Guid.NewGuid().ToString("N"));
                Directory.CreateDirectory(plugin);
                foreach (var f in Directory.GetFiles(Path.Combine(root, "091_belnetorSage100WawiRENROZOEtiket", "src", "bin", "Debug", "net48")))
                    File.Copy(f, Path.Combine(plugin, Path.GetFileName(f)));
                // One port on the server-side pty at 9600 baud, 8 data bits, no parity, bound to
                // the host assembly and to connection "rnz30", which the --connection argument
                // below maps to the database file.
                File.WriteAllText(Path.Combine(plugin, "belnetor.SerialPort.dll.config"),
                    "<configuration><configSections><section name=\"SerialPorts\" type=\"belnetor.SerialPort.Config.SerialPortConnectionsSection, belnetor.SerialPort\" /></configSections>" +
                    "<SerialPorts><add PortName=\"" + ptys[0] + "\" BaudRate=\"9600\" Parity=\"None\" DataBits=\"8\" WaitCommand=\"1\" SendSuffix=\"1\" HostAssemblyName=\"" + Host + "\" DestinationDBConnection=\"rnz30\" /></SerialPorts></configuration>");

                // LD_PRELOAD loads ptyserial.so into the mono process, and BELNETOR_PRINT_DIR
                // points printing at a "print" folder inside the plug-in copy.
                appServer = Start("mono", "\"" + Path.Combine(server, "AppServer.exe") + "\" --connection \"rnz30=" + file + "\" --seconds 60 \"" + Path.Combine(plugin, Host + ".dll") + "\"",
                    Path.Combine(server, "ptyserial.so"), Path.Combine(plugin, "print"), line => { lock (log) log.AppendLine(line); });
                // Readiness is taken from the log text alone. On a 30 s timeout the whole log so
                // far becomes the failure message.
                Assert.True(await Within(Task.Run(async () => { while (!log.ToString().Contains("App server running")) await Task.Delay(50); }), 30000), log.ToString());
                await Task.Delay(1000);

                var answer = new StringBuilder();
                // A buffer size of 1 keeps writes out of the FileStream's own buffer. ReadWrite
                // lets the same device send the command and receive the replies.
                using (var scanner = new FileStream(ptys[1], FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite, 1))
                {
                    // The command ends with CR LF, as the scanner sends it.
                    var data = Encoding.ASCII.GetBytes("AP07START\r\n");
                    scanner.Write(data, 0, data.Length);
                    scanner.Flush();
                    var buffer = new byte[256];
                    // Replies can arrive in several chunks, so they are collected until the text
                    // holds "_OK" or Read returns 0. The check runs before each Read, so the loop
                    // stops right after the OK arrives.
                    var reading = Task.Run(() => { int n; while (!answer.ToString().Contains("_OK") && (n = scanner.Read(buffer, 0, buffer.Length)) > 0) answer.Append(Encoding.ASCII.GetString(buffer, 0, n)); });
                    Assert.True(await Within(reading, 30000), "no answer on the port; server log:\n" + log);
                }
                // "AP07START_WAIT\r\nAP07START_OK\r\n" splits, with empty entries dropped, into
                // exactly these two lines in this order. Any extra, missing or reordered reply
                // fails.
                Assert.Equal(new[] { "AP07START_WAIT", "AP07START_OK" }, answer.ToString().Split(new[] { '\r', '\n' }, StringSplitOptions.RemoveEmptyEntries).Select(s => s.Trim()));
            }
            finally
            {
                // Both processes are killed whether the assertions passed or not, before the file
                // is reopened below.
                if (appServer != null && !appServer.HasExited) appServer.Kill();
                if (!socat.HasExited) socat.Kill();
            }
            // Opened only after the server has been killed, so the counts read what the server
            // left in the file.
            using (var man = PalDatabase.Open(file))
            {
                var dev = man.MainDevice;
                // active as the code reads it (true is -1)
                Assert.Equal(1, dev.ExecuteScalar<int>("select count(*) from abaPaletten where ProdAuftragNr = 5001 and MaschinenNr = 'AP07' and Aktiv = -1", null));
                // The unit's single position carries the 24 pieces in the base unit.
                Assert.Equal(24m, dev.ExecuteScalar<decimal>("select pp.MengeBasis from abaPalettenPos pp join abaPaletten p on p.Versandeinheit = pp.Versandeinheit where p.ProdAuftragNr = 5001 and p.MaschinenNr = 'AP07'", null));
                // its print job holds the unit's batch (print batch rows with job and id)
                Assert.Equal(24m, dev.ExecuteScalar<decimal>("select c.Menge from abaDruckPalettenPosChargen c join abaPaletten p on p.Versandeinheit = c.Versandeinheit where p.ProdAuftragNr = 5001 and p.MaschinenNr = 'AP07' and c.DruckJobId > 0", null));
            }
        }

        /// <summary>
        /// True if the task finishes first, false if the delay does. A task that loses is not
        /// cancelled and keeps running.
        /// </summary>
        private static async Task<bool> Within(Task task, int milliseconds) => await Task.WhenAny(task, Task.Delay(milliseconds)) == task;

        /// <summary>
        /// Starts a program with both output streams redirected and hands every non-null line to
        /// onLine on a thread-pool thread (null marks end of stream). A null preload or printDir
        /// leaves that environment variable unset.
        /// </summary>
        private static Process Start(string program, string arguments, string preload, string printDir, Action<string> onLine)
        {
            var info = new ProcessStartInfo(program, arguments) { UseShellExecute = false, RedirectStandardOutput = true, RedirectStandardError = true };
            if (preload != null) info.EnvironmentVariables["LD_PRELOAD"] = preload;
            if (printDir != null) info.EnvironmentVariables["BELNETOR_PRINT_DIR"] = printDir;
            var process = new Process { StartInfo = info };
            process.OutputDataReceived += (s, e) => { if (e.Data != null) onLine(e.Data); };
            process.ErrorDataReceived += (s, e) => { if (e.Data != null) onLine(e.Data); };
            process.Start();
            process.BeginOutputReadLine();
            process.BeginErrorReadLine();
            return process;
        }
    }
}
