/*
 * Turns raw text replies from the scale into WaageReply objects and builds error replies from
 * exceptions. ParseReply always records the request and raw reply, but splits the reply on ';' and
 * fills the weight fields only when gewichtLesen is true. ParseStueckgewichtBerechnen works on a
 * reply that has already been built and switches it to an error when the stripped text starts with
 * "E". Numbers that fail decimal.Parse throw to the caller.
 */
using System;
using belnetor.Waage.Core;
using System.Globalization;

namespace belnetor.Waage.Bosche
{
	class MCIReplyParser
	{
		public static WaageReply ParseReply(string request, string reply, bool gewichtLesen)
		{
			WaageReply result = new WaageReply();
			result.Request = request;
			result.Reply = reply;

			string[] splitted = reply.Split(new char[] { ';' });

			if (gewichtLesen == true)
			{
				// At least seven fields are needed because indexes 2, 4, 5 and 6 are read
				// unconditionally.
				if (splitted.Length < 7) return CreateReplyFromException(request, new Exception("Unbekannte Antwort"));

				result.GewichtLesenReply = new GewichtLesenReply();
				// Any status field other than exactly "ST" counts as moving.
				result.GewichtLesenReply.InBewegung = splitted[2] != "ST";
				result.GewichtLesenReply.Bruttogewicht = decimal.Parse(splitted[4].Replace("GRO:", "").Replace(" ", ""), CultureInfo.InvariantCulture);
				result.GewichtLesenReply.Nettogewicht = decimal.Parse(splitted[5].Replace("NET:", "").Replace(" ", ""), CultureInfo.InvariantCulture);
				// "PTAR:" must be removed before "TAR:", otherwise "PTAR:1.5" would become "P1.5"
				// and fail to parse.
				result.GewichtLesenReply.Taragewicht = decimal.Parse(splitted[6].Replace("PTAR:","").Replace("TAR:", "").Replace(" ", ""), CultureInfo.InvariantCulture);
				if(splitted.Length>7) result.GewichtLesenReply.ReferenzGewicht = decimal.Parse(splitted[7].Replace(" ", "").Replace("UW:",""), CultureInfo.InvariantCulture);
				if (splitted.Length > 8) result.GewichtLesenReply.Anzahl = decimal.Parse(splitted[8].Replace(" ", "").Replace("CNT:", ""), CultureInfo.InvariantCulture);
				// A gross reading with zero tare and zero net is treated as net, e.g. gross 5, net
				// 0, tare 0 gives net 5.
				if (result.GewichtLesenReply.Bruttogewicht != 0 && result.GewichtLesenReply.Taragewicht == 0 && result.GewichtLesenReply.Nettogewicht==0) result.GewichtLesenReply.Nettogewicht = result.GewichtLesenReply.Bruttogewicht;
				// Date and time come from the local clock at parse time, not from the reply.
				result.GewichtLesenReply.Datum = DateTime.Now.ToShortDateString();
				result.GewichtLesenReply.Zeit= DateTime.Now.ToShortTimeString();
				result.GewichtLesenReply.Einheit = "Kg";
				result.GewichtLesenReply.Input= reply;
				result.MessageType = MessageType.Info;
			}
			return result;
		}

		internal static WaageReply StueckgewichtFestliegen(WaageReply repl)
		{
			// Returns the reply unchanged.
			return repl;
		}

		public static WaageReply CreateReplyFromException(string request, Exception ex)
		{
			WaageReply result = new WaageReply { Request = request };
			result.MessageType = MessageType.Error;
			result.Message = ex.Message;
			return result;
		}

		public static WaageReply ParseStueckgewichtBerechnen(WaageReply result)
		{
			//3.313243  CNT.COU

			//E5.000:50


			if (result.MessageType == MessageType.Error) return result;
			string reply = result.Reply.Replace("CNT.COU", "");
			if (reply.StartsWith(".")) reply = reply.Substring(1);
			// For "E5.000:50" the message becomes "5.000:50". For "3.313243  CNT.COU" nothing
			// changes.
			if (reply.StartsWith("E"))
			{
				result.MessageType = MessageType.Error;
				result.Message = reply.Substring(1);
			}
			return result;
		}
	}
}
