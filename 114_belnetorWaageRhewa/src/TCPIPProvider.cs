/*
 * Drives a scale over TCP/IP. Create parses the connection string, builds the helper and
 * subscribes to its incoming data. Each weighing or tare method then builds a bracketed command
 * text and passes it through SendCommand to the helper, and WaageReplyParser turns the raw answer
 * into a WaageReply; failures come back as error replies instead of being thrown. Data pushed by
 * the helper and the ticks of the one-shot timer started by NotifyStatus are both forwarded
 * through OnNotificationRecieved, and a handler that sets Cancel stops the timer from being
 * re-armed or passes the cancel back to the helper's event.
 */
using belnetor.Waage.Core;
using belnetor.Waage.Rhewa.Properties;
using System;
using System.Diagnostics;
using System.Globalization;
using System.Threading;

namespace belnetor.Waage.Rhewa
{
	[CommProviderArtibute(true, "Rhewa 84vario", CommunicationType.TCPIP)]
	public class TCPIPProvider : ICommunicationProvider
	{
		/// <summary>
		/// Null until Create runs; SendCommand then catches the resulting exception and returns an
		/// error reply, while SendCommandWithNotification has no such catch.
		/// </summary>
		public TCPIPHelper _tcpIpHelper;
		private int _waageNummer;
		private Timer _timer;

		public event NotificationRecievedDelegate OnNotificationRecieved;
		public void RaiseNotificationRecieved(DataRecievedEventArgs e)
		{
			// The empty request lets the parser's length check pass for any non-empty message, and
			// true makes it a weight reply, so unless it has an error ending it must carry the
			// <GB>, <GN> and <GS> values.
			WaageReply reply = WaageReplyParser.ParseReply(string.Empty, e.Message, true);
			if (reply == null)
				return;
			WaageEventArgs eventArgs = new WaageEventArgs(reply);

			// Event feuern...
			if (OnNotificationRecieved != null)
				OnNotificationRecieved(this, eventArgs);

			// Passes a handler's Cancel back to the sender of the data event.
			e.Cancel = eventArgs.Cancel;
		}
        
        #region Properties
		public int WaageNummer 
		{
			get
			{
				return _waageNummer;
			}
		}

		[DebuggerBrowsable(DebuggerBrowsableState.Never)]
		private decimal stueckgewicht = 0;
		public decimal Stueckgwicht 
		{
			get
			{
				return stueckgewicht;
			}
			private set
			{
				stueckgewicht = value;
			}
		}
        #endregion

        #region Tara
        public WaageReply Tara(decimal taraGewicht)
        {
            return HandTara(taraGewicht);
        }
        #endregion

        #region Wiegen
        public WaageReply Wiegen()
        {
            return GewichtswerteLesen(this.WaageNummer, true);
        }

		public WaageReply WiegenInBewegung()
		{
			return GewichtswerteLesen(this.WaageNummer, false);
		}
        #endregion

        #region Start/StopNotify
        public void NotifyStatus(int intervall)
		{
			// The timer fires once after intervall milliseconds and never repeats by itself;
			// intervall is also passed as the state object so timer_Tick can re-arm it with the
			// same delay.
			_timer = new Timer(timer_Tick, intervall, intervall, Timeout.Infinite);
		}
        #endregion

        #region Create
		public void Create(string connectionString)
		{		
            TCPIPConnection tcpIpConnection = TCPIPConnection.FromConnectionString(connectionString);
            _tcpIpHelper = new TCPIPHelper(tcpIpConnection);
            _tcpIpHelper.OnDataRecieved += _tcpIpHelper_OnDataRecieved;
            // The scale number comes from the same connection string and is what Wiegen and
            // WiegenInBewegung pass on.
            _waageNummer = tcpIpConnection.WaageNummer;
		}
		
		private void _tcpIpHelper_OnDataRecieved(object senger, DataRecievedEventArgs e)
		{
            WaageReply reply = WaageReplyParser.ParseReply(string.Empty, e.Message, true);
            if (reply == null)
                return;
            WaageEventArgs eventArgs = new WaageEventArgs(reply);

            // Event feuern...
            OnNotificationRecieved?.Invoke(this, eventArgs);

            e.Cancel = eventArgs.Cancel;
        }
        #endregion

        #region Low-Level functions
        private void SendCommandWithNotification(string command)
		{
			_tcpIpHelper.SendCommandWithNotification(command);
		}
		
		private WaageReply SendCommand(string command)
		{
			return SendCommand(command, false);
		}

		private WaageReply SendCommand(string command, bool gewichtLesen)
		{
			WaageReply reply = null;
			try
			{
                string retString = "";
                int i = 0;
                // Sends the command up to 10 times while the parser returns null. After the tenth
                // null the loop ends and the reply is turned into an error.
                while (reply == null)
                {
                    i++;
					retString = _tcpIpHelper.SendCommand(command);
					reply = WaageReplyParser.ParseReply(command, retString, gewichtLesen);
                    if (i >= 10)
                        break;
                }
                if (reply == null)
                {
                    // Turned into an error reply by the catch below, like any exception from the
                    // helper or the parser.
                    throw new Exception("Unsupported reply");
                }
            }
			catch(Exception ex)
			{
				reply = WaageReplyParser.CreateReplyFromException(command, ex);
			}
			return reply;
		}

		private void timer_Tick(object stateInfo)
		{
			// Reads without the standstill prefix, and the result, error replies included, is
			// forwarded to the handlers.
			var reply = WiegenInBewegung();
			WaageEventArgs eventArgs = new WaageEventArgs(reply);

			// Event feuern...
			OnNotificationRecieved?.Invoke(this, eventArgs);

			// Re-arms for exactly one more tick only while no handler cancels, so a single cancel
			// ends the polling.
			if (!eventArgs.Cancel)
				_timer.Change((int)stateInfo, Timeout.Infinite);
		}

		#endregion

		#region Funktionen
		public WaageReply GewichtswerteLesen()
		{
            return GewichtswerteLesen(0, true);
        }
		public WaageReply GewichtswerteLesen(int waageNummer)
		{
            return GewichtswerteLesen(waageNummer, true);
		}
        public WaageReply GewichtswerteLesen(int waageNummer, bool stillStand)
        {
            string command = "<GB7><GN7><GS7><Fa>";
            // The standstill variant adds <FA1><In7> in front, and the parser then also reads an
            // <In> value into IdentNummer when the reply contains one.
            if (stillStand)
                command = "<FA1><In7><GB7><GN7><GS7><Fa>";
            return SendCommand(command, true);
        }


		public WaageReply TaraAusgleich()
		{
			string command = "<FT>";
			return SendCommand(command);
		}

		public WaageReply HandTara(decimal taraWert)
		{
			// Invariant culture keeps a dot as the decimal separator, e.g. 12.5m gives <FH12.5> on
			// any machine.
			string command = string.Format("<FH{0}>", taraWert.ToString(CultureInfo.InvariantCulture));
			return SendCommand(command);
		}

		public WaageReply TaraLoeschen()
		{
			string command = "<Fh>";
			return SendCommand(command);
		}

		public WaageReply StueckgewichtBerechnen(decimal stck)
		{
			string command = string.Format("<Fh{0}>", Stueckgwicht.ToString(CultureInfo.InvariantCulture));
			return SendCommand(command);
		}

		public WaageReply StueckgewichtFestliegen(decimal gewicht)
		{
			// Only stored locally; no command is sent, and the OK reply carries no Request or
			// Reply text.
			Stueckgwicht = gewicht;
			return new WaageReply { MessageType = MessageType.OK };
		}

		public WaageReply VerpackVStart(string orderNo)
		{
			// The packing functions are not available for this scale and throw instead of
			// returning an error reply.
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
		#endregion
	}
}
