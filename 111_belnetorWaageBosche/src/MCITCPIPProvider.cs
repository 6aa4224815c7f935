/*
 * Talks to a scale over TCP/IP using ASCII commands terminated by CR LF. Create must run first: it
 * builds the TCP helper from the connection string, reads the scale number and subscribes to
 * unsolicited data, which is parsed as a weight reading and raised as a notification. Public
 * operations build command strings with channel "A" and go through sendCommand. That method
 * retries until a stable reading arrives when one is required, and turns any exception into an
 * error reply. NotifyStatus starts a timer that polls the weight and raises the same notification
 * event.
 */
using System;
using belnetor.Waage.Core;
using System.Text;
using System.Collections.Generic;
using System.Threading;

namespace belnetor.Waage.Bosche
{
	[CommProviderArtibute(true, "Bosche MCI TCPIP", CommunicationType.TCPIP)]
	public class MCITCPIPProvider : ICommunicationProvider
	{
		private TCPIPHelper _tcpIpHelper;
		private int _waageNummer;
		private Timer _timer;
		private string _kanal = "A";

		public int WaageNummer
		{
			get
			{
				return _waageNummer;
			}
		}

		public event NotificationRecievedDelegate OnNotificationRecieved;

		public void Create(string connectionString)
		{
			TCPIPConnection tcpIpConn=TCPIPConnection.FromConnectionString(connectionString);
			_tcpIpHelper = new TCPIPHelper(tcpIpConn);
			_tcpIpHelper.OnDataRecieved += new DataRecievedDelegate(_tcpIpHelper_OnDataRecieved);
			_waageNummer = tcpIpConn.WaageNummer;
		}

		public void NotifyStatus(int intervall)
		{
			// The timer is one-shot (period Infinite) and carries the interval as state so
			// timer_Tick can re-arm it.
			_timer = new Timer(new TimerCallback(timer_Tick), intervall, intervall, Timeout.Infinite);
		}

		public WaageReply Tara(decimal taraGewicht)
		{
			// Invariant culture keeps '.' as separator, e.g. 1.5 gives "WEI.PTAA:1.5".
			return sendCommand(string.Format(System.Globalization.CultureInfo.InvariantCulture, "WEI.PTA{0}:{1}",_kanal,taraGewicht), false);
		}

		public WaageReply TaraAusgleich()
		{
			return sendCommand("WEI.TAR", false);
		}

		public WaageReply TaraLoeschen()
		{
			// Clearing tare sends a preset tare of zero, "WEI.PTAA:0".
			return Tara(0);
		}
		

		public WaageReply Wiegen()
		{
			// Wiegen insists on a stable reading; WiegenInBewegung accepts a moving one.
			return sendCommand("CNT.MDF" + _kanal, true,true);
		}

		public WaageReply WiegenInBewegung()
		{
			return sendCommand("CNT.MDF" + _kanal, true, false);
		}

		private void timer_Tick(object stateInfo)
		{
			WaageReply result = WiegenInBewegung();
			WaageEventArgs e = new WaageEventArgs(result);
			if (OnNotificationRecieved!=null)
			{ 
				OnNotificationRecieved(this, e);
				// Polling continues only while a handler is attached and does not set Cancel; with
				// no handler it stops after the first tick.
				if (!e.Cancel) _timer.Change((int)stateInfo, Timeout.Infinite);
			} 
		}

		private void _tcpIpHelper_OnDataRecieved(object senger, DataRecievedEventArgs e)
		{
			WaageReply reply= MCIReplyParser.ParseReply("", e.Message, true);
			if (reply == null) return;
			WaageEventArgs e2 = new WaageEventArgs(reply);
			if (OnNotificationRecieved != null) OnNotificationRecieved(this, e2);
		}

		private byte[] Command2Bytes(string command)
		{
			List<byte> bytes = new List<byte>();
			bytes.AddRange(Encoding.ASCII.GetBytes(command));
			bytes.AddRange(new byte[] { 13, 10 });
			return bytes.ToArray();
		}

		/// <summary>
		/// Returns the first non-blank reply; after all attempts come back blank, the text
		/// "Unsupported reply" is returned, which a weight parse rejects for having too few fields.
		/// </summary>
		private string SendCommand(string command, int attempts = 3)
		{
			byte[] data = Command2Bytes(command);
			for (int i = 0; i < attempts; i++)
			{
				string reply = _tcpIpHelper.SendCommand(data);
				if (!string.IsNullOrWhiteSpace(reply)) return reply;
			}
			return "Unsupported reply";
		}

		private WaageReply sendCommand(string command, bool gewichtLesen, bool stable=false)
		{
			WaageReply result = null;
			try
			{
				string reply = "";
				int tuts = 0;
				// The result is set back to null only when a stable reading is required and the
				// scale reports motion. It stops after 10 rounds of up to 3 sends each, then
				// throws, and the catch turns that into an error reply.
				while (result == null)
				{
					tuts++;
					reply = SendCommand(command);
					result = MCIReplyParser.ParseReply(command, reply, gewichtLesen);
					if ((gewichtLesen && result.GewichtLesenReply != null && result.GewichtLesenReply.InBewegung)&& stable)  result=null;
					if (tuts >= 10) break;
				}
				if (result == null)
				{
					throw new Exception("Unsupported reply");
				}
			}
			catch (Exception ex)
			{
				result = MCIReplyParser.CreateReplyFromException(command, ex);
			}
			return result;
		}

		public WaageReply StueckgewichtBerechnen(decimal stck)
		{
			// The reply text is then checked for an "E"-prefixed error.
			WaageReply result = sendCommand(string.Format(System.Globalization.CultureInfo.InvariantCulture, "CNT.COU{0}:{1}",_kanal, stck), false);
			return MCIReplyParser.ParseStueckgewichtBerechnen(result);
		}

		public WaageReply StueckgewichtFestliegen(decimal gewicht)
		{
			// The value is scaled by 1000 before sending, e.g. 0.0025 becomes "CNT.UNWA:2.5000".
			gewicht=gewicht*1000;
			System.Globalization.NumberFormatInfo fi = new System.Globalization.NumberFormatInfo();
			fi.NumberDecimalSeparator = ".";
			WaageReply result = sendCommand("CNT.UNW" + _kanal + ":" + gewicht.ToString(fi), false);
			return MCIReplyParser.StueckgewichtFestliegen(result);
		}



		public WaageReply VerpackVStart(string orderNo)
		{
			// Packing operations are not supported by this provider and always throw
			// NotSupportedException.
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
