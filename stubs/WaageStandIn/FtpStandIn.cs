// Stand-in for the FTP server of a checkweigher (SysTec VerpackV scale, 154 FtpHelper / VerpackVManager): a plain
// FTP server on 127.0.0.1 over a local folder, for one user and password. Commands: USER PASS SYST FEAT OPTS TYPE
// PWD CWD CDUP PASV EPSV LIST NLST RETR STOR DELE SIZE MDTM NOOP QUIT; LIST answers in the Unix "ls -l" form.
using System;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;

namespace belnetor.Stubs.WaageStandIn
{
    public class FtpStandIn : IDisposable
    {
        private readonly TcpListener _listener;
        private volatile bool _stopped;

        public FtpStandIn(int port, string root, string user, string password)
        {
            Root = Path.GetFullPath(root);
            User = user;
            Password = password;
            Directory.CreateDirectory(Root);
            _listener = new TcpListener(IPAddress.Loopback, port);
        }

        public string Root { get; }
        public string User { get; }
        public string Password { get; }
        public int Port => ((IPEndPoint)_listener.LocalEndpoint).Port;

        public void Start()
        {
            _listener.Start();
            new Thread(() =>
            {
                while (!_stopped)
                {
                    TcpClient client;
                    try { client = _listener.AcceptTcpClient(); }
                    catch (SocketException) { return; }
                    catch (ObjectDisposedException) { return; }
                    new Thread(() => Serve(client)) { IsBackground = true }.Start();
                }
            }) { IsBackground = true }.Start();
        }

        public void Dispose()
        {
            _stopped = true;
            _listener.Stop();
        }

        private void Serve(TcpClient client)
        {
            using (client)
            using (var stream = client.GetStream())
            using (var reader = new StreamReader(stream, Encoding.ASCII))
            using (var writer = new StreamWriter(stream, Encoding.ASCII) { NewLine = "\r\n", AutoFlush = true })
            {
                string cwd = "/", user = null;
                bool loggedIn = false;
                TcpListener passive = null;
                writer.WriteLine("220 belnetor checkweigher FTP stand-in");
                try
                {
                    string line;
                    while ((line = reader.ReadLine()) != null)
                    {
                        var sp = line.IndexOf(' ');
                        var cmd = (sp < 0 ? line : line.Substring(0, sp)).ToUpperInvariant();
                        var arg = sp < 0 ? "" : line.Substring(sp + 1);
                        if (!loggedIn && cmd != "USER" && cmd != "PASS" && cmd != "QUIT")
                        {
                            writer.WriteLine("530 Not logged in.");
                            continue;
                        }
                        switch (cmd)
                        {
                            case "USER": user = arg; writer.WriteLine("331 Password required."); break;
                            case "PASS":
                                loggedIn = user == User && arg == Password;
                                writer.WriteLine(loggedIn ? "230 Logged in." : "530 Login incorrect.");
                                break;
                            case "SYST": writer.WriteLine("215 UNIX Type: L8"); break;
                            case "FEAT": writer.WriteLine("211 No features."); break;
                            // Any OPTS option gets 200 here, including the unknown ones that a
                            // standard FTP server rejects with 501.
                            case "OPTS": writer.WriteLine("200 OK."); break;
                            // The type argument is ignored, so every transfer sends the file bytes
                            // unchanged; a standard FTP server in ASCII type (TYPE A) converts
                            // line endings.
                            case "TYPE": writer.WriteLine("200 Type set."); break;
                            case "NOOP": writer.WriteLine("200 OK."); break;
                            case "PWD": writer.WriteLine("257 \"" + cwd + "\""); break;
                            case "CWD":
                                var dir = Combine(cwd, arg);
                                if (Directory.Exists(Local(dir))) { cwd = dir; writer.WriteLine("250 OK."); }
                                else writer.WriteLine("550 No such directory.");
                                break;
                            case "CDUP": cwd = Combine(cwd, ".."); writer.WriteLine("250 OK."); break;
                            case "PASV":
                            case "EPSV":
                                passive?.Stop();
                                passive = new TcpListener(IPAddress.Loopback, 0);
                                passive.Start();
                                var p = ((IPEndPoint)passive.LocalEndpoint).Port;
                                writer.WriteLine(cmd == "PASV"
                                    ? string.Format(CultureInfo.InvariantCulture, "227 Entering Passive Mode (127,0,0,1,{0},{1}).", p / 256, p % 256)
                                    : string.Format(CultureInfo.InvariantCulture, "229 Entering Extended Passive Mode (|||{0}|).", p));
                                break;
                            case "LIST":
                            case "NLST":
                                var listDir = Local(Combine(cwd, arg.StartsWith("-") ? "" : arg));
                                if (!Directory.Exists(listDir)) { writer.WriteLine("550 No such directory."); break; }
                                var text = new StringBuilder();
                                foreach (var d in Directory.GetDirectories(listDir).OrderBy(x => x, StringComparer.Ordinal))
                                    text.Append(cmd == "NLST" ? Path.GetFileName(d) : Entry(true, 0, Directory.GetLastWriteTime(d), Path.GetFileName(d))).Append("\r\n");
                                foreach (var f in Directory.GetFiles(listDir).OrderBy(x => x, StringComparer.Ordinal))
                                    text.Append(cmd == "NLST" ? Path.GetFileName(f) : Entry(false, new FileInfo(f).Length, File.GetLastWriteTime(f), Path.GetFileName(f))).Append("\r\n");
                                Transfer(writer, ref passive, s => { var b = Encoding.UTF8.GetBytes(text.ToString()); s.Write(b, 0, b.Length); });
                                break;
                            case "RETR":
                                var src = Local(Combine(cwd, arg));
                                if (!File.Exists(src)) { writer.WriteLine("550 No such file."); break; }
                                Transfer(writer, ref passive, s => { using (var fs = File.OpenRead(src)) fs.CopyTo(s); });
                                break;
                            case "STOR":
                                var dest = Local(Combine(cwd, arg));
                                if (!Directory.Exists(Path.GetDirectoryName(dest))) { writer.WriteLine("550 No such directory."); break; }
                                Transfer(writer, ref passive, s => { using (var fs = File.Create(dest)) s.CopyTo(fs); });
                                break;
                            case "DELE":
                                var del = Local(Combine(cwd, arg));
                                if (!File.Exists(del)) { writer.WriteLine("550 No such file."); break; }
                                File.Delete(del);
                                writer.WriteLine("250 Deleted.");
                                break;
                            case "SIZE":
                                var sz = Local(Combine(cwd, arg));
                                writer.WriteLine(File.Exists(sz) ? "213 " + new FileInfo(sz).Length.ToString(CultureInfo.InvariantCulture) : "550 No such file.");
                                break;
                            case "MDTM":
                                var md = Local(Combine(cwd, arg));
                                writer.WriteLine(File.Exists(md) ? "213 " + File.GetLastWriteTimeUtc(md).ToString("yyyyMMddHHmmss", CultureInfo.InvariantCulture) : "550 No such file.");
                                break;
                            case "QUIT": writer.WriteLine("221 Bye."); return;
                            // PORT and EPRT also end here with 502, so only passive data
                            // connections work, whereas a standard FTP server also accepts active
                            // mode, which is its default.
                            default: writer.WriteLine("502 Command not implemented."); break;
                        }
                    }
                }
                catch (IOException) { }
                finally { passive?.Stop(); }
            }
        }

        private static void Transfer(StreamWriter writer, ref TcpListener passive, Action<Stream> work)
        {
            if (passive == null) { writer.WriteLine("425 Use PASV first."); return; }
            writer.WriteLine("150 Opening data connection.");
            using (var data = passive.AcceptTcpClient())
            using (var s = data.GetStream())
                work(s);
            passive.Stop();
            passive = null;
            writer.WriteLine("226 Transfer complete.");
        }

        private static string Entry(bool directory, long length, DateTime time, string name) =>
            string.Format(CultureInfo.InvariantCulture, "{0} 1 owner group {1,10} {2} {3}",
                directory ? "drwxr-xr-x" : "-rw-r--r--", length, time.ToString("MMM dd HH:mm", CultureInfo.InvariantCulture), name);

        private static string Combine(string cwd, string path)
        {
            path = Uri.UnescapeDataString(path ?? "").Replace('\\', '/');
            var full = path.StartsWith("/") ? path : cwd.TrimEnd('/') + "/" + path;
            var parts = new System.Collections.Generic.List<string>();
            foreach (var part in full.Split(new[] { '/' }, StringSplitOptions.RemoveEmptyEntries))
            {
                if (part == ".") continue;
                if (part == "..") { if (parts.Count > 0) parts.RemoveAt(parts.Count - 1); continue; }
                parts.Add(part);
            }
            return "/" + string.Join("/", parts);
        }

        private string Local(string ftpPath) => Path.Combine(Root, ftpPath.TrimStart('/').Replace('/', Path.DirectorySeparatorChar));
    }
}
