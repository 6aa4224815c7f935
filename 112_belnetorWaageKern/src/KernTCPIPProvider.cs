/*
 * Drives a Kern scale over TCP/IP as an ICommunicationProvider, sending single lowercase command
 * letters and decoding answers with KernReplyParser. Create must run first, because it builds the
 * TCPIPHelper every other call uses and subscribes to data the scale pushes unprompted. Every
 * command goes through sendCommand, which resends while the parser returns null and turns any
 * exception into an error reply, so sendCommand itself does not throw. NotifyStatus starts a
 * one-shot timer that weighs, raises OnNotificationRecieved and then re-arms itself.
 */
using System;
using belnetor.Waage.Core;

namespace belnetor.Waage.Kern
{
    /// <summary>
    /// Kern Scale Kommunikation via TCPIP
    /// </summary>
    [CommProviderArtibute(true, "Kern TCPIP", CommunicationType.One)]
    public class KernTCPIPProvider : ICommunicationProvider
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
            // The interval is passed both as timer state and as due time, with a period of -1 so
            // the timer fires once; timer_Tick reads the state back to schedule the next tick.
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
            var wgl = Wiegen();

            // The tare value is never sent to the scale. It only gates the command, which runs
            // just when the value equals the current gross reading; for example, Tara(0) succeeds
            // only while the scale shows 0.
            if (taraGewicht == wgl.GewichtLesenReply.Bruttogewicht)
            {
                var result = TaraAusgleich();

                // The result of "t" is returned only after a two-second pause on the calling
                // thread.
                System.Threading.Thread.Sleep(2000);

                return result;
            }
            else
                return KernReplyParser.CreateReplyFromException("Tara", new NotSupportedException("not supported"));
        }

        public WaageReply TaraAusgleich()
        {
            return sendCommand("t", false);
        }

        public WaageReply TaraLoeschen()
        {
            // Clearing tare reuses Tara, so it has an effect only when the scale currently reads
            // zero.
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
            return sendCommand("s", true);
        }

        public WaageReply WiegenInBewegung()
        {
            return sendCommand("w", true);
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
            try
            {
                string reply = "";
                var attempts = 0;
                // The loop repeats only while the parser returns null, meaning a reply that is not
                // 19 characters, for at most 10 sends; an error reply or a thrown exception ends
                // it at once.
                while (wReply == null)
                {
                    attempts++;
                    // send command to Scale
                    reply = _tcpIpHelper.SendCommand(command);
                    // Parse Reply
                    wReply = KernReplyParser.ParseReply(command, reply,gewichtLesen);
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
            // This is either the parsed reply or an error reply built from the caught exception,
            // with the command letter as its request.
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
                // The timer is re-armed only while a handler is attached and has not set Cancel;
                // otherwise polling stops for good.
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
            // Pushed frames answer no request, so the request is empty; frames of the wrong length
            // are dropped.
            var reply = KernReplyParser.ParseReply("", e.Message, true);
            if (reply == null)
                return;
            var args = new WaageEventArgs(reply);
            if (OnNotificationRecieved != null)
                OnNotificationRecieved(this, args);
        }
        #endregion
    }
}
