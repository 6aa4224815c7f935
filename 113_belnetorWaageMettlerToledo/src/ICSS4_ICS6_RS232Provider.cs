/*
 * Talks to a Mettler Toledo ICS4/ICS6 scale over TCP/IP by sending ASCII text commands that end in
 * CR LF and turning the text replies into WaageReply objects. The provider builds each command,
 * sends it through TCPIPHelper with retries, and hands the reply string to the parser method for
 * that command, which chooses an outcome by the reply's prefix. Every failure, whether a known
 * error prefix, an unknown reply or a thrown exception, becomes a WaageReply of type Exception
 * carrying only a message. Create must run first, since it sets up the TCP helper that every
 * command uses. Subscribers to OnNotificationRecieved also get readings from unsolicited data and
 * from a timer that re-arms itself.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading;
using belnetor.Waage.Core;
using System.Globalization;

namespace belnetor.Waage.MettlerToledo
{
    /// <summary>
    /// Stateless static parsers, one per command reply, that map reply prefixes to results or
    /// exception replies.
    /// </summary>
    class ICSS4_ICS6_ReplyParser
    {
        /// <summary>
        /// Splits on runs of anything other than digits and dots, skips pieces that are empty or a
        /// lone dot, and parses the first remaining piece with invariant culture, so "kg1.979x"
        /// gives 1.979. Input without digits gives zero.
        /// </summary>
        public static decimal GetFirstNumber(string input)
        {
            foreach (var item in Regex.Split(input, @"[^0-9\.]+").Where(c => c != "." && c.Trim() != ""))
            {
                return decimal.Parse(item, System.Globalization.CultureInfo.InvariantCulture);
            }
            return decimal.Zero;
        }

        public static WaageReply ParseGewichtLesen(string request, string reply)
        {
            try
            {
                // The more specific "SX I", "SX +" and "SX -" checks must come before the bare
                // "SX" check, or error replies would be parsed as weights.
                if (reply.StartsWith("SX I")) return CreateReplyFromException(request, new Exception(Properties.Resources.ErrCommandNotExecutable));
                if (reply.StartsWith("SX +")) return CreateReplyFromException(request, new Exception(Properties.Resources.ErrOverload));
                if (reply.StartsWith("SX -")) return CreateReplyFromException(request, new Exception(Properties.Resources.ErrUnderload));
                if (reply.StartsWith("SX"))
                {
                    //SX I08_B 2.054 kg_T 0.075 kg_N 1.979 kg_L l PT
                    //SX S         2.054 kg   0.075 kg  1.979 kg
                    var parts = Regex.Replace(reply, @"\s+", " ").Split(' ');
                    var result = new WaageReply() { Reply = reply, Request = request, MessageType = MessageType.Result }; ;
                    var waagereply = new GewichtLesenReply();
                    waagereply.InBewegung = (parts[1] != "S");
                    waagereply.Input = reply;
                    waagereply.Nettogewicht = GetFirstNumber(parts[6]);
                    waagereply.Taragewicht = GetFirstNumber(parts[9]);
                    waagereply.Bruttogewicht = GetFirstNumber(parts[3]);
                    result.GewichtLesenReply = waagereply;
                    return result;
                }
                return CreateReplyFromException(request, new Exception(Properties.Resources.ErrUnknownResponse));
            }
            catch (Exception ex)
            {
                // A reply with too few tokens throws IndexOutOfRangeException here and is returned
                // as an exception reply, not rethrown.
                return CreateReplyFromException(request, ex);
            }
        }

        public static WaageReply ParseAlibi(string request, string reply)
        {
            try
            {
                if (reply.StartsWith("AMR I")) return CreateReplyFromException(request, new Exception(Properties.Resources.ErrCommandNotExecutable));
                if (reply.StartsWith("AMR A"))
                {
                    //AMR A 0 ; 0 ; 1 ; 1 ; 0 ; 0 ; ; kg ; ; kg ; 03.03.2015 ; 14:42:57;
                    var parts = reply.Replace("AMR A\r\n", "").Split(';');
                    var result = new WaageReply() { Reply = reply, Request = request, MessageType = MessageType.Result }; ;
                    var waagereply = new GewichtLesenReply();
                    int waegungIdent;
                    // If field 0 is not an integer, IdentNummer keeps its default.
                    if (int.TryParse(parts[0], out waegungIdent))
                        waagereply.IdentNummer = waegungIdent;
                    waagereply.InBewegung = false;
                    waagereply.Input = reply;
                    waagereply.Nettogewicht = GetFirstNumber(parts[5]);
                    waagereply.Taragewicht = GetFirstNumber(parts[7]);
                    // The alibi record holds no gross value, so gross is computed as net plus
                    // tare.
                    waagereply.Bruttogewicht = waagereply.Nettogewicht + waagereply.Taragewicht;
                    result.GewichtLesenReply = waagereply;
                    return result;
                }
                return CreateReplyFromException(request, new Exception(Properties.Resources.ErrUnknownResponse));
            }
            catch (Exception ex)
            {
                return CreateReplyFromException(request, ex);
            }
        }

        /// <summary>
        /// "STA A" is success with an empty reading. Both "STA L" (tare beyond capacity) and "STA
        /// I" (in motion) map to the same not-executable message.
        /// </summary>
        internal static WaageReply Tara(string request, string repl)
        {
            if (repl.StartsWith("STA A"))
            {
                var result = new WaageReply() { MessageType = MessageType.Result, GewichtLesenReply = new GewichtLesenReply() };
                return result;
            }
            //TARE CA 3 kg; TARE VALUE EXCEEDS CA!
            if (repl.StartsWith("STA L")) return CreateReplyFromException(request, new Exception(Properties.Resources.ErrCommandNotExecutable));
            //IN MOTION
            if (repl.StartsWith("STA I")) return CreateReplyFromException(request, new Exception(Properties.Resources.ErrCommandNotExecutable));
            return CreateReplyFromException(request, new Exception(Properties.Resources.ErrUnknownResponse));
        }

        /// <summary>
        /// Only the exception's message is kept. The Reply field stays unset.
        /// </summary>
        public static WaageReply CreateReplyFromException(string request, Exception ex)
        {
            var reply = new WaageReply() { Request = request };
            reply.MessageType = MessageType.Exception;
            reply.Message = ex.Message;
            return reply;
        }

        public static WaageReply TaraDelete(string request, string reply)
        {
            if (reply.StartsWith("TAC I")) return CreateReplyFromException(request, new Exception(Properties.Resources.ErrCommandNotExecutable));
            if (reply.StartsWith("TAC A"))
            {
                var result = new WaageReply() { MessageType = MessageType.Result, GewichtLesenReply = new GewichtLesenReply() };
                return result;
            }
            return CreateReplyFromException(request, new Exception(Properties.Resources.ErrUnknownResponse));
        }

    }

    /// <summary>
    /// Registers this provider under the display name for the TCP/IP communication type.
    /// </summary>
    [CommProviderArtibute(true, "Mettler Toledo ICS4(6)", CommunicationType.TCPIP)]
    public class ICSS4__ICS6__TCPIPProvider : ICommunicationProvider
    {
        private int _waageNummer;
        /// <summary>
        /// CR LF terminator appended to every command.
        /// </summary>
        private byte[] command_suffix = new byte[2] { 13, 10 };
        private System.Threading.Timer _timer;
        private TCPIPHelper _tcpIpHelper;
        public int WaageNummer { get { return _waageNummer; } }

        public event NotificationRecievedDelegate OnNotificationRecieved;

        public void Create(string connectionString)
        {
            var conn = TCPIPConnection.FromConnectionString(connectionString);
            _tcpIpHelper = new TCPIPHelper(conn);
            _waageNummer = conn.WaageNummer;
            _tcpIpHelper.OnDataRecieved += new DataRecievedDelegate(_tcpIpHelper_OnDataRecieved);
        }

        /// <summary>
        /// Unsolicited data is always parsed as a weight reply, with an empty request.
        /// </summary>
        private void _tcpIpHelper_OnDataRecieved(object senger, DataRecievedEventArgs e)
        {
            var replay = ICSS4_ICS6_ReplyParser.ParseGewichtLesen("", e.Message);
            if (replay == null)
                return;
            var args = new WaageEventArgs(replay);
            if (OnNotificationRecieved != null)
                OnNotificationRecieved(this, args);
        }

        public void NotifyStatus(int intervall)
        {
            // Period -1 makes the timer one-shot, first firing after intervall ms. The interval is
            // passed as state so each tick can re-arm it.
            _timer = new System.Threading.Timer(Timer_Tick, intervall, intervall, -1);
        }

        /// <summary>
        /// Re-arms only when a subscriber exists and has not set Cancel. With no subscriber,
        /// polling stops after the first tick.
        /// </summary>
        private void Timer_Tick(object state)
        {
            var result = WiegenInBewegung();
            var waageEventArgs = new WaageEventArgs(result);
            if (OnNotificationRecieved != null)
            {
                OnNotificationRecieved(this, waageEventArgs);
                if (!waageEventArgs.Cancel)
                    _timer.Change((int)state, -1);
            }
        }

        public WaageReply Tara(decimal taraGewicht)
        {
            // A zero or negative tare clears the tare instead of setting it.
            if (taraGewicht <= 0) return TaraLoeschen();
            // Invariant culture keeps the decimal point a dot, so 1.5 is sent as "STA 1.5".
            string aframe = String.Format("STA {0}", taraGewicht.ToString(System.Globalization.CultureInfo.InvariantCulture));
            string repl = SendCommand(aframe);
            var results = ICSS4_ICS6_ReplyParser.Tara(aframe, repl);
            return results;
        }

        public WaageReply TaraAusgleich()
        {
            // Uses the current gross weight as the new tare, which brings the net weight to zero.
            var result = Wiegen();
            return Tara(result.GewichtLesenReply.Bruttogewicht);
        }

        public WaageReply TaraLoeschen()
        {
            string reply = SendCommand("TAC");
            return ICSS4_ICS6_ReplyParser.TaraDelete("TAC", reply);
        }

        public WaageReply Wiegen()
        {
            // Reads the live weight with SX, then the last stored alibi record with AMR LAST. Both
            // commands are always sent.
            var reply = ICSS4_ICS6_ReplyParser.ParseGewichtLesen("SX", SendCommand("SX"));
            var alibi = ICSS4_ICS6_ReplyParser.ParseAlibi("AMR LAST", SendCommand("AMR LAST"));

            // If either read fails, the SX reply is returned. When only the alibi read fails, that
            // is still a result.
            if (reply.MessageType == MessageType.Exception)
                return reply;
            if (alibi.MessageType == MessageType.Exception)
                return reply;

            // The alibi record is returned only when net, tare and gross all match the live
            // reading exactly. Any difference yields an alibi failure.
            if (reply.GewichtLesenReply.Nettogewicht == alibi.GewichtLesenReply.Nettogewicht &&
                reply.GewichtLesenReply.Taragewicht == alibi.GewichtLesenReply.Taragewicht &&
                reply.GewichtLesenReply.Bruttogewicht == alibi.GewichtLesenReply.Bruttogewicht)
                return alibi;
            return ICSS4_ICS6_ReplyParser.CreateReplyFromException("SX", new Exception(Properties.Resources.ErrAlibiFailed));
        }

        public WaageReply WiegenInBewegung()
        {
            // Reads the current weight without waiting for stability, so InBewegung may be true.
            var reply = SendCommand("SXI");
            return ICSS4_ICS6_ReplyParser.ParseGewichtLesen("SXI", reply);
        }

        private byte[] Command2Bytes(string command)
        {
            var result = new List<byte>();
            // Commands are encoded as ASCII, so characters outside ASCII cannot be sent as
            // written.
            result.AddRange(System.Text.Encoding.ASCII.GetBytes(command));
            result.AddRange(command_suffix);
            return result.ToArray();
        }

        private string SendCommand(string command, int attempts = 3)
        {

            byte[] btcmd = Command2Bytes(command);
            // Resends until a non-blank reply arrives, up to attempts times. With attempts at
            // zero, nothing is sent.
            for (int i = 0; i < attempts; i++)
            {
                var result = _tcpIpHelper.SendCommand(btcmd);
                
                if (!String.IsNullOrWhiteSpace(result)) 
                    return result;
            }
            // This fallback matches no prefix in any parser, so each caller turns it into an
            // unknown-response exception reply.
            return "Unsupported reply";
        }

        /// <summary>
        /// Piece-weight and packaging operations are not available on this scale and always throw
        /// NotSupportedException.
        /// </summary>
        public WaageReply StueckgewichtBerechnen(decimal stck)
        {
            throw new NotSupportedException();
        }

        public WaageReply StueckgewichtFestliegen(decimal gewicht)
        {
            throw new NotSupportedException();
        }

        public WaageReply VerpackVStart(string orderNo)
        {
            throw new NotSupportedException();
        }

        public WaageReply VerpackVPause(string orderNo)
        {
            throw new NotSupportedException();
        }

        public WaageReply VerpackVEnd(string orderNo)
        {
            throw new NotSupportedException();
        }
    }
}
