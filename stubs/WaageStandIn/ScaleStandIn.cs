// Stand-in for a weighing scale (device), reached over TCP on 127.0.0.1. It answers the protocol
// of one driver (Bosche MCI, Kern, Kern KXS-TM, Mettler Toledo ICS4/6, Rhewa 84vario, S7 PLC)
// from its own state: a gross weight that is set from outside, a tare and a zero point that the
// commands change, the net computed from them, and an alibi memory for stable readings.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading;

namespace belnetor.Stubs.WaageStandIn
{
    public class ScaleStandIn : IDisposable
    {
        private static readonly CultureInfo Inv = CultureInfo.InvariantCulture;
        private readonly object _lock = new object();
        private readonly List<TcpListener> _listeners = new List<TcpListener>();
        private readonly List<TcpClient> _clients = new List<TcpClient>();
        private readonly Dictionary<int, TcpClient> _s7ReplyClients = new Dictionary<int, TcpClient>();
        private int _s7Commands, _s7Replies;
        private decimal _rawGross, _zero, _tare, _unitWeight;
        private bool _presetTare;
        private int _alibiIdent;
        private decimal[] _alibi; // net, tare of the last stored reading

        public string Protocol { get; }
        public int Port { get; }
        public decimal Capacity { get; set; } = 1000m;
        /// <summary>When set, the scale reports a moving (not stable) reading.</summary>
        public bool Moving { get; set; }
        /// <summary>When set, the scale accepts connections but never answers.</summary>
        public bool Silent { get; set; }
        /// <summary>Commands received, in order (for a caller that wants to see them).</summary>
        public List<string> Received { get; } = new List<string>();

        public ScaleStandIn(string protocol, int port)
        {
            Protocol = protocol.ToLowerInvariant();
            Port = port;
        }

        /// <summary>Weight on the platform, kg (what the load cell sees).</summary>
        public decimal Load { get { lock (_lock) return _rawGross; } set { lock (_lock) _rawGross = value; } }
        public decimal Gross { get { lock (_lock) return _rawGross - _zero; } }
        public decimal Tare { get { lock (_lock) return _tare; } }
        public decimal Net { get { lock (_lock) return _rawGross - _zero - _tare; } }

        public void Start()
        {
            Listen(Port);
            if (Protocol == "s7")
                Listen(Port + 1);
        }

        private void Listen(int port)
        {
            var listener = new TcpListener(IPAddress.Loopback, port);
            listener.Start();
            _listeners.Add(listener);
            new Thread(() => Accept(listener, port)) { IsBackground = true }.Start();
        }

        private void Accept(TcpListener listener, int port)
        {
            while (true)
            {
                TcpClient client;
                try { client = listener.AcceptTcpClient(); }
                catch (Exception) { return; }
                lock (_clients)
                {
                    _clients.Add(client);
                    // S7: replies go out on the port itself, commands come in on port + 1; the
                    // n-th command connection is answered on the n-th reply connection.
                    if (Protocol == "s7" && port == Port)
                    {
                        _s7ReplyClients[++_s7Replies] = client;
                        continue;
                    }
                }
                int pairNo = Protocol == "s7" ? Interlocked.Increment(ref _s7Commands) : 0;
                new Thread(() => Serve(client, pairNo)) { IsBackground = true }.Start();
            }
        }

        private void Serve(TcpClient client, int pairNo)
        {
            try
            {
                using (client)
                {
                    NetworkStream stream = client.GetStream();
                    var buffer = new byte[1024];
                    while (true)
                    {
                        int n = stream.Read(buffer, 0, buffer.Length);
                        if (n <= 0) return;
                        var text = new StringBuilder(Encoding.ASCII.GetString(buffer, 0, n));
                        Thread.Sleep(20);
                        while (stream.DataAvailable)
                        {
                            n = stream.Read(buffer, 0, buffer.Length);
                            text.Append(Encoding.ASCII.GetString(buffer, 0, n));
                        }
                        string command = text.ToString();
                        lock (Received) Received.Add(command);
                        if (Silent) continue;
                        string reply = Answer(command);
                        if (reply == null) continue;
                        NetworkStream target = stream;
                        if (Protocol == "s7")
                        {
                            TcpClient replyClient = null;
                            for (int i = 0; i < 50 && replyClient == null; i++)
                            {
                                lock (_clients) _s7ReplyClients.TryGetValue(pairNo, out replyClient);
                                if (replyClient == null) Thread.Sleep(20);
                            }
                            if (replyClient == null) continue;
                            target = replyClient.GetStream();
                        }
                        byte[] data = Encoding.ASCII.GetBytes(reply);
                        target.Write(data, 0, data.Length);
                    }
                }
            }
            catch (IOException) { }
            catch (ObjectDisposedException) { }
            catch (InvalidOperationException) { }
        }

        /// <summary>Answers one command in the scale's protocol, or null for no answer.</summary>
        public string Answer(string command)
        {
            lock (_lock)
            {
                switch (Protocol)
                {
                    case "bosche": return Bosche(command.Trim());
                    case "kern": return Kern(command.Trim());
                    case "kxs": return KernKxs(command.Trim());
                    case "mettler": return Mettler(command.Trim());
                    case "rhewa": return Rhewa(command.Trim());
                    case "s7": return S7(command.Trim());
                    default: throw new ArgumentException("unknown protocol " + Protocol);
                }
            }
        }

        private decimal G => _rawGross - _zero;
        private decimal N => _rawGross - _zero - _tare;
        private static string F(decimal d) => d.ToString("0.000", Inv);

        private void StoreAlibi()
        {
            _alibiIdent++;
            _alibi = new[] { N, _tare };
        }

        private static decimal ParseNumber(string text)
        {
            // the Bosche driver sends the tare in the PC's culture, so both separators are read
            return decimal.Parse(text.Trim().Replace(',', '.'), NumberStyles.Number, Inv);
        }

        // Bosche MCI, channel A: CNT.MDFA, WEI.TAR, WEI.PTAA:x, CNT.COUA:n, CNT.UNWA:g*1000
        private string Bosche(string cmd)
        {
            if (cmd == "CNT.MDFA")
            {
                string reply = string.Format(Inv, "A;0;{0};0;GRO: {1};NET: {2};{3}: {4}", Moving ? "MO" : "ST", F(G), F(N), _presetTare ? "PTAR" : "TAR", F(_tare));
                if (_unitWeight > 0)
                    reply += string.Format(Inv, ";UW: {0};CNT: {1}", _unitWeight.ToString("0.000000", Inv), Math.Round(N / _unitWeight));
                return reply + "\r\n";
            }
            if (cmd == "WEI.TAR") { _tare = G; _presetTare = false; return cmd + "\r\n"; }
            if (cmd.StartsWith("WEI.PTAA:")) { _tare = ParseNumber(cmd.Substring(9)); _presetTare = _tare != 0; return cmd + "\r\n"; }
            if (cmd.StartsWith("CNT.COUA:"))
            {
                decimal count = ParseNumber(cmd.Substring(9));
                if (count <= 0 || N <= 0) return string.Format(Inv, "CNT.COU.E{0}:{1}\r\n", F(N), count);
                _unitWeight = N / count;
                return _unitWeight.ToString("0.000000", Inv) + "  CNT.COU\r\n";
            }
            if (cmd.StartsWith("CNT.UNWA:")) { _unitWeight = ParseNumber(cmd.Substring(9)) / 1000m; return cmd + "\r\n"; }
            return "E01 " + cmd + "\r\n";
        }

        // Kern: s (stable), w (moving), t (tare), no terminator; 19-character weight line
        private string Kern(string cmd)
        {
            if (cmd == "s" || cmd == "w")
                return " " + (N < 0 ? "-" : "+") + " " + F(Math.Abs(N)).PadLeft(11) + " kg\r\n";
            if (cmd == "t") { _tare = G; return "t\r\n"; }
            return "ERROR\r\n";
        }

        // Kern KXS-TM/KXG-TM: S, W, T, Z with CR LF; 20-character weight line "W001 +    1.234 kg"
        private string KernKxs(string cmd)
        {
            if (cmd == "S" || cmd == "W")
                return "W001 " + (N < 0 ? "-" : "+") + F(Math.Abs(N)).PadLeft(9) + " kg\r\n";
            if (cmd == "T") { _tare = G; return "T A\r\n"; }
            if (cmd == "Z") { _zero = _rawGross; _tare = 0; return "Z A\r\n"; }
            return "ERROR\r\n";
        }

        // Mettler Toledo: SX, SXI, STA x, TAC, AMR LAST
        private string Mettler(string cmd)
        {
            if (cmd == "SX" || cmd == "SXI")
            {
                if (G > Capacity) return cmd + " +\r\n";
                if (_rawGross < 0) return cmd + " -\r\n";
                if (cmd == "SX" && !Moving) StoreAlibi();
                return string.Format(Inv, "{0} {1} B {2} kg N {3} kg T {4} kg\r\n", cmd, Moving ? "D" : "S", F(G), F(N), F(_tare));
            }
            if (cmd.StartsWith("STA "))
            {
                decimal tare = ParseNumber(cmd.Substring(4));
                if (tare > Capacity) return "STA L\r\n";
                if (Moving) return "STA I\r\n";
                _tare = tare;
                return "STA A " + F(tare) + " kg\r\n";
            }
            if (cmd == "TAC") { _tare = 0; return "TAC A\r\n"; }
            if (cmd == "AMR LAST")
            {
                if (_alibi == null) return "AMR I\r\n";
                return string.Format(Inv, "AMR A\r\n{0} ; 0 ; 1 ; 1 ; 0 ; {1} kg ; ; {2} kg ; ; kg ; {3:dd.MM.yyyy} ; {3:HH:mm:ss};\r\n",
                    _alibiIdent, F(_alibi[0]), F(_alibi[1]), DateTime.Now);
            }
            return "ES\r\n";
        }

        // Rhewa 84vario: tags <..>; a reading puts each value before its tag, e.g. "12.500<GB>"
        private string Rhewa(string cmd)
        {
            var reply = new StringBuilder();
            foreach (Match m in Regex.Matches(cmd, "<([^<>]*)>"))
            {
                string tag = m.Groups[1].Value;
                if (tag == "FA1") { StoreAlibi(); reply.Append("<FA1>"); }
                else if (tag == "Fa") reply.Append("<Fa>");
                else if (tag == "In7") reply.Append(_alibiIdent).Append("<In>");
                else if (tag == "GB7") reply.Append(F(G)).Append("<GB>");
                else if (tag == "GN7") reply.Append(F(N)).Append("<GN>");
                else if (tag == "GS7") reply.Append(F(_tare)).Append("<GS>");
                else if (tag == "FT") { _tare = G; reply.Append("<FT>"); }
                else if (tag.StartsWith("FH"))
                {
                    decimal tare = ParseNumber(tag.Substring(2));
                    if (tare < 0 || tare > Capacity) return "<" + tag + "!>";
                    _tare = tare;
                    reply.Append("<" + tag + ">");
                }
                else if (tag.StartsWith("Fh")) { _tare = 0; reply.Append("<" + tag + ">"); }
                else return "<" + tag + "%!>";
            }
            return reply.Length == 0 ? "<#>" : reply + "\r\n";
        }

        // S7 PLC: ZN01SAWP'       ' on port + 1, answered on port: "ZN01SAWP" + net in grams (10) + CR
        private string S7(string cmd)
        {
            if (cmd != "ZN01SAWP'       '") return null;
            return "ZN01SAWP" + Math.Round(N * 1000m).ToString("0", Inv).PadLeft(10) + "\r";
        }

        public void Dispose()
        {
            foreach (var l in _listeners) l.Stop();
            lock (_clients) foreach (var c in _clients) c.Close();
        }
    }
}
