/*
 * Drives a Kern KXS-TM/KXG-TM scale over TCP/IP as an ICommunicationProvider, using uppercase
 * commands ended by CR LF and decoding answers with KernReplyParserKxsTm. As in the general Kern
 * provider, Create must run first to build the TCPIPHelper and subscribe to pushed data.
 * sendCommand resends while the parser returns null and wraps exceptions as error replies, and
 * NotifyStatus runs a self-rearming one-shot weighing timer. Tare handling differs: it picks a
 * zero or a tare command from the requested or measured weight instead of comparing against the
 * gross reading.
 */
using System;
using belnetor.Waage.Core;

namespace belnetor.Waage.Kern
{
    /// <summary>
    /// Kern Scale Kommunikation via TCPIP
    /// </summary>
    [CommProviderArtibute(true, "Kern TCPIP KXS-TM/KXG-TM", CommunicationType.One)]
    public class KernTcpIpKxsTmProvider : ICommunicationProvider
    {
        #region private Variables
        private TCPIPHelper _tcpIpHelper;
        private int _waageNummer;
        private System.Threading.Timer _timer;
        #endregion

        #region public Properties
        public int WaageNummer { get { return _waageNummer; } }
        #endregion

        #region public Mehtods
        public event NotificationRecievedDelegate OnNotificationRecieved;

        public void Create(string connectionString)
        {
            var conn = TCPIPConnection.FromConnectionString(connectionString);
            _tcpIpHelper = new TCPIPHelper(conn);
            _tcpIpHelper.OnDataRecieved += new DataRecievedDelegate(_tcpIpHelper_OnDataRecieved);
            _waageNummer = conn.WaageNummer;
        }

        public void NotifyStatus(int intervall)
        {
            // A period of -1 makes each tick one-shot, and the interval travels as timer state so
            // timer_Tick can re-arm with it.
            _timer = new System.Threading.Timer(new System.Threading.TimerCallback(timer_Tick), intervall, intervall, -1);
        }


        public WaageReply StueckgewichtBerechnen(decimal stck)
        {
            throw new NotSupportedException();
        }

        public WaageReply StueckgewichtFestliegen(decimal gewicht)
        {
            throw new NotSupportedException();
        }

        public WaageReply Tara(decimal taraGewicht)
        {
            // Only the sign of the argument matters: zero or negative sends Z, any positive value
            // sends T, and the value itself is never sent.
            if (taraGewicht <= 0)
                return sendCommand("Z", false);
         
            return sendCommand("T", false);
        }

        public WaageReply TaraAusgleich()
        {
            var wgl = Wiegen();

            // MessageType is checked first, so the net weight is read only from a successful
            // weighing, and a failed weighing falls through to T. Example: a net reading of -0.2
            // sends Z, and 1.5 sends T.
            if (wgl.MessageType == MessageType.None && wgl.GewichtLesenReply.Nettogewicht <= 0.0M)
                return Tara(0.0M);

            return sendCommand("T", false);
        }

        public WaageReply TaraLoeschen()
        {
            return Tara(0.0M);
        }

        public WaageReply VerpackVEnd(string orderNo)
        {
            throw new NotSupportedException();
        }

        public WaageReply VerpackVPause(string orderNo)
        {
            throw new NotSupportedException();
        }

        public WaageReply VerpackVStart(string orderNo)
        {
            throw new NotSupportedException();
        }

        public WaageReply Wiegen()
        {
            return sendCommand("S", true);
        }

        public WaageReply WiegenInBewegung()
        {
            return sendCommand("W", true);
        }
        #endregion

        #region private Methods
        /// <summary>
        /// Send Command to Scale and Parse the Reply
        /// </summary>
        /// <param name="command">Command to Send</param>
        /// <returns>Reply Object</returns>
        private WaageReply sendCommand(string command, bool gewichtLesen)
        {
            WaageReply wReply = null;
            // The terminator is added before the loop, so it goes out with every send and is also
            // stored as the request in any reply, error replies included.
            command += "\r\n";

            try
            {
                string reply = "";
                var attempts = 0;
                // The loop resends only while the parser returns null for a reply that is not 20
                // characters, at most 10 times; error replies and exceptions end it.
                while (wReply == null)
                {
                    attempts++;
                    // send command to Scale
                    reply = _tcpIpHelper.SendCommand(command);
                    // Parse Reply
                    wReply = KernReplyParserKxsTm.ParseReply(command, reply, gewichtLesen);
                    if (attempts >= 10)
                        break;
                }

                if (wReply == null)
                {
                    throw new Exception("Unsupported reply");
                }
            }
            catch (Exception ex)
            {
                // Create Reply From Exception
                wReply = KernReplyParser.CreateReplyFromException(command, ex);
            }
            return wReply;
        }

        /// <summary>
        /// Wie oft die Waage State Raussenden soll.
        /// </summary>
        /// <param name="stateInfo"></param>
        private void timer_Tick(Object stateInfo)
        {
            var wReply = WiegenInBewegung();
            var args = new WaageEventArgs(wReply);
            if (OnNotificationRecieved != null)
            {
                OnNotificationRecieved(this, args);
                // The timer re-arms only when a handler is subscribed and left Cancel false; with
                // no subscriber, the first tick is the last.
                if (args.Cancel == false)
                    _timer.Change((int)stateInfo, -1);
            }
        }

        /// <summary>
        /// Daten von der Waage angekommen
        /// </summary>
        /// <param name="senger">sender</param>
        /// <param name="e"></param>
        private void _tcpIpHelper_OnDataRecieved(object senger, DataRecievedEventArgs e)
        {
            // Pushed data goes through the KXS-TM parser; replies it cannot parse are dropped
            // silently.
            var reply = KernReplyParserKxsTm.ParseReply("", e.Message, true);
            if (reply == null)
                return;
            var args = new WaageEventArgs(reply);
            if (OnNotificationRecieved != null)
                OnNotificationRecieved(this, args);
        }
        #endregion
    }
}
