/*
 * Turns a raw text reply from a Kern scale into a WaageReply, and wraps exceptions as error
 * replies. ParseReply first checks for an error marker. It then returns an empty weight result for
 * commands that carry no weight, or decodes a fixed 19-character weight frame. A null result means
 * a frame of the wrong length, which the provider's send loop answers by sending again. Both
 * providers use CreateReplyFromException for any exception thrown while sending or parsing.
 */
using System;
using System.Linq;
using belnetor.Waage.Core;
using System.Globalization;

namespace belnetor.Waage.Kern
{
    public class KernReplyParser
    {
        /// <summary>
        /// Convert a Kern TCPIP Reply string to WaageReply Reply
        /// </summary>
        /// <param name="request">the Command Request String</param>
        /// <param name="reply">Reply from the Scale</param>
        /// <param name="gewichtLesen">Gewicht Lesen oder nicht</param>
        /// <returns>parsed Reply</returns>
        public static WaageReply ParseReply(string request, string reply, bool gewichtLesen)
        {
            WaageReply wReply = new WaageReply();
            wReply.Request = request;
            wReply.Reply = reply;

            // The check ignores case and matches anywhere in the text; the error reply returned
            // carries only the request and the message "Error", not the raw reply.
            if (reply.ToUpper().Contains("ERROR"))
                return CreateReplyFromException(request, new Exception("Error"));
            else
            {
                if (gewichtLesen == false)
                {
                    wReply.MessageType = MessageType.None;
                    wReply.GewichtLesenReply = new GewichtLesenReply();
                    return wReply;
                }
                else
                {
                    // Any other length yields null rather than an exception so the caller can
                    // resend; a frame of the right length with non-numeric weight characters makes
                    // decimal.Parse throw a FormatException instead.
                    if (reply.Length != 19)
                        return null;

                    string sign = reply.Substring(1, 1);
                    // The weight is the 12 characters from index 3 with every M removed, and the
                    // default number style accepts blanks around it. Example: sign '-' at index 1
                    // and "      12.500" from index 3 give -12.500.
                    decimal nettoGewicht = decimal.Parse(reply.Substring(3, 12).Replace("M", ""), CultureInfo.InvariantCulture);
                    if (sign == "-")
                        nettoGewicht = decimal.MinusOne * nettoGewicht;

                    wReply.GewichtLesenReply = new GewichtLesenReply();
                    // The frame holds one weight only, so gross and net get the same signed value,
                    // tare is zero, and date and time come from the local clock at parse time.
                    wReply.GewichtLesenReply.Bruttogewicht = nettoGewicht;
                    wReply.GewichtLesenReply.BruttoNegativ = (nettoGewicht < 0);
                    wReply.GewichtLesenReply.Nettogewicht = nettoGewicht;
                    wReply.GewichtLesenReply.Taragewicht = 0.0M;
                    wReply.GewichtLesenReply.Taracode = "";
                    wReply.GewichtLesenReply.Datum = DateTime.Now.ToShortDateString();
                    wReply.GewichtLesenReply.Zeit = DateTime.Now.ToShortTimeString();
                    wReply.GewichtLesenReply.Einheit = reply.Substring(13, 3);
                    wReply.GewichtLesenReply.Input = reply;
                    

                    wReply.MessageType = MessageType.None;
                    return wReply;
                }
            }
        }

        /// <summary>
        /// Create a Reply Message from an Error Message
        /// </summary>
        /// <param name="request">Request String</param>
        /// <param name="ex">occured Exception</param>
        /// <returns>WaageReply Object</returns>
        public static WaageReply CreateReplyFromException(string request, Exception ex)
        {
            WaageReply wReply = new WaageReply();
            wReply.Request = request;
            wReply.MessageType = MessageType.Error;
            wReply.Message = ex.Message;
            return wReply;
        }
    }
}
