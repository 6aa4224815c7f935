/*
 * Talks to a scale over two TCP connections: commands go out on Port + 1 and replies are read back
 * on Port, both taken from the parsed connection string. Create must run first, because
 * OpenConnections reads the address and port it stores. Wiegen opens the sockets, polls up to five
 * times and closes them again. WiegenInBewegung leaves them open so that the self-re-arming timer
 * started by NotifyStatus can reuse them until a handler sets Cancel. S7ReplyParser turns the raw
 * text into weight replies or error replies, and the tare, piece-weight and packaging calls throw
 * NotSupportedException.
 */
namespace belnetor.Waage.S7
{
    using belnetor.Waage.Core;
    using System;
    using System.Collections.Generic;
    using System.IO;
    using System.Net;
    using System.Net.Sockets;
    using System.Text;
    using System.Threading;

    [CommProviderArtibute(true, "S7 TCPIP", CommunicationType.TCPIP)]
    public class S7TCPIPProvider : ICommunicationProvider
    {
        /// <summary>
        /// Stays 0 until Create copies the number from the connection string.
        /// </summary>
        private int _waageNummer = 0;
        
        private TCPIPConnection _tcpIpConn;
        /// <summary>
        /// Send-side client connected to Port + 1; commands are written to its stream _stm.
        /// </summary>
        private TcpClient _tcpclnt;
        /// <summary>
        /// Receive-side client connected to Port itself; replies are read from _stmEmpfang.
        /// </summary>
        private TcpClient _tcpclntEmpfang;
        private NetworkStream _stm;
        private NetworkStream _stmEmpfang;
        private Timer _timer;

        public int WaageNummer { get => _waageNummer; set => _waageNummer = value; }

        public event NotificationRecievedDelegate OnNotificationRecieved;


		public void Create(string connectionString)
		{
            // Every later socket call depends on _tcpIpConn, so calling OpenConnections before
            // this throws a NullReferenceException.
            _tcpIpConn = TCPIPConnection.FromConnectionString(connectionString);
            WaageNummer = _tcpIpConn.WaageNummer;
        }

		public void NotifyStatus(int intervall)
		{
            OpenConnections();

            // Due time intervall with period Infinite makes the timer fire once; the interval
            // travels as state so the tick can re-arm it.
            _timer = new Timer(timer_Tick, intervall, intervall, Timeout.Infinite);
        }

        private void timer_Tick(object state)
        {
            WaageReply requestResult;
            try
            {
                requestResult = WiegenInBewegung();
            }
            catch (Exception e)
            {
                // Any exception becomes an error reply carrying the same command text, so handlers
                // always receive a reply.
                requestResult = S7ReplyParser.CreateReplyFromException("ZN01SAWP'       '", e);
            }
            WaageEventArgs args = new WaageEventArgs(requestResult);
            OnNotificationRecieved?.Invoke(this, args);

            // The timer is re-armed only after every handler has returned, so ticks never overlap;
            // Cancel stops polling and releases both sockets.
            if (!args.Cancel)
                _timer.Change((int)state, Timeout.Infinite);
            else
                CloseConnections();
        }

        public WaageReply Tara(decimal taraGewicht)
        {
            throw new NotSupportedException();
        }

        public WaageReply TaraAusgleich()
        {
            throw new NotSupportedException();
        }

        public WaageReply TaraLoeschen()
        {
            throw new NotSupportedException();
        }

        public WaageReply Wiegen()
        {
            try
            {
                OpenConnections();

                // SendCommand returns null only for an empty or wrong-length reply, and that
                // triggers a retry. After five nulls, null is returned. An exception yields a
                // non-null error reply and ends the loop at once.
                int cnt = 0;
                while (true)
                {
                    WaageReply reply = SendCommand("ZN01SAWP'       '");
                    
                    if (reply != null)
                        return reply;

                    cnt++;
                    if (cnt >= 5)
                        return reply;
                }
            }
            finally
            {
                // Runs on success too, so each Wiegen call opens and closes fresh sockets.
                CloseConnections();
            }
        }

        /// <summary>
        /// Same retry loop as Wiegen but without closing, so repeated timer ticks keep the
        /// connections alive.
        /// </summary>
        public WaageReply WiegenInBewegung()
        {
            OpenConnections();

            int cnt = 0;
            while (true)
            {
                WaageReply reply = SendCommand("ZN01SAWP'       '");

                if (reply != null)
                    return reply;

                cnt++;
                if (cnt >= 5)
                    return reply;
            }
        }

        public WaageReply SendCommand(string command)
        {
            try
            {
                List<byte> dataToSend = new List<byte>(Encoding.ASCII.GetBytes(command));
                // Each command is terminated with CR LF.
                dataToSend.AddRange(new byte[] { 0x0D, 0x0A });

                MemoryStream ms = new MemoryStream();
                byte[] data = new byte[1024];

                _stm.Write(dataToSend.ToArray(), 0, dataToSend.Count);

                int dataBytes = 0;
                // Gives the scale 200 ms to start answering before the first read.
                if (!_stmEmpfang.DataAvailable)
                    Thread.Sleep(200);

                // Reads keep going while data arrives within 200 ms of the previous chunk; a
                // longer silence ends the reply.
                do
                {
                    if (_stmEmpfang.DataAvailable)
                        dataBytes = _stmEmpfang.Read(data, 0, 1024);

                    ms.Write(data, 0, dataBytes);

                    if (!_stmEmpfang.DataAvailable)
                        Thread.Sleep(200);
                }
                while (_stmEmpfang.DataAvailable);

                string replyString = Encoding.ASCII.GetString(ms.ToArray());
                return S7ReplyParser.ParseReply(command, replyString);
            }
            catch (Exception e)
            {
                // Socket or parse failures come back as ErrorMessage replies, never as null.
                return S7ReplyParser.CreateReplyFromException(command, e);
            }
        }

        public void OpenConnections()
		{
            // Reuses the sockets only while both still report Connected. Otherwise both are
            // rebuilt, after the old clients are closed here.
            if (_tcpclnt != null && _tcpclnt.Connected && _tcpclntEmpfang != null && _tcpclntEmpfang.Connected)
                return;

            // The half-broken pair is closed before both clients are replaced.
            CloseConnections();
            _tcpclnt = new TcpClient();
            _tcpclntEmpfang = new TcpClient();
            // The send socket is connected first, then the receive socket on the base port.
            _tcpclnt.Connect(IPAddress.Parse(_tcpIpConn.IPAddress), _tcpIpConn.Port + 1);
            _tcpclntEmpfang.Connect(IPAddress.Parse(_tcpIpConn.IPAddress), _tcpIpConn.Port);

            _stm = _tcpclnt.GetStream();
            _stmEmpfang = _tcpclntEmpfang.GetStream();
        }
		public void CloseConnections()
		{
            try
            {
                // Each client is closed in its own try block, so a failure on one still lets the
                // other close. Errors are swallowed, and the fields stay set, so OpenConnections
                // later sees Connected false and rebuilds.
                if (_tcpclnt != null)
                {
                    if (_tcpclnt.Connected && _tcpclnt.GetStream() != null)
                        _tcpclnt.GetStream().Close();
                    _tcpclnt.Close();
                }
            }
            catch (Exception)
            {
            }

            try
            {
                if (_tcpclntEmpfang != null)
                {
                    if (_tcpclntEmpfang.Connected && _tcpclntEmpfang.GetStream() != null)
                        _tcpclntEmpfang.GetStream().Close();
                    _tcpclntEmpfang.Close();
                }
            }
            catch (Exception)
            {
            }
        }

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


    class S7ReplyParser
    {
        public static WaageReply ParseReply(string request, string reply)
        {
            WaageReply tReply = new WaageReply
            {
                Request = request,
                Reply = reply
            };

            // A null return tells the caller to retry; the reply object built above is dropped.
            if (string.IsNullOrWhiteSpace(reply))
                return null;

            // Only replies of exactly 19 characters are accepted.
            if (reply.Length != 19)
                return null;            

            // The text from index 8 to the end is parsed and divided by 1000, so 12345 becomes
            // 12.345. A parse failure throws, and SendCommand turns it into an error reply.
            decimal gewicht = decimal.Parse(reply.Substring(8)) / 1000;
            // No tare is reported, so gross and net weight both hold the same value.
            tReply.GewichtLesenReply = new GewichtLesenReply
            {
                Bruttogewicht = gewicht,
                BruttoNegativ = gewicht < 0,
                Nettogewicht = gewicht,
                Taragewicht = 0,
                Taracode = ""
            };

            // Date and time come from the local clock at parse time, formatted with the current
            // culture.
            tReply.GewichtLesenReply.Datum = DateTime.Now.ToShortDateString();
            tReply.GewichtLesenReply.Zeit = DateTime.Now.ToShortTimeString();
            // The unit is taken from the three characters at index 13.
            tReply.GewichtLesenReply.Einheit = reply.Substring(13, 3);
            tReply.GewichtLesenReply.Input = reply;
            tReply.MessageType = MessageType.InfoMessage;

            return tReply;
        }

        /// <summary>
        /// Error replies carry only the request and the exception message, with no weight data.
        /// </summary>
        public static WaageReply CreateReplyFromException(string request, Exception ex)
        {
            WaageReply tReply = new WaageReply
            {
                Request = request,
                MessageType = MessageType.ErrorMessage,
                Message = ex.Message
            };

            return tReply;
        }

    }
}
