/*
 * Decodes replies from Kern KXS-TM/KXG-TM scales into WaageReply objects. Error screening, the
 * no-weight path and exception wrapping work as in the general Kern parser, but the weight frame
 * differs. A weight frame must be exactly 20 characters: a five-character prefix, one sign
 * character and a value in kilograms. Returning null for any other length lets the provider's send
 * loop ask for the weight again.
 */
using System;
using System.Linq;
using belnetor.Waage.Core;
using System.Globalization;

namespace belnetor.Waage.Kern
{
    public class KernReplyParserKxsTm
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
                    // The provider resends on null up to ten times; a FormatException from the
                    // parse below ends the attempt with an error reply instead.
                    if (reply.Length != 20)
                        return null;
                    
                    reply = reply.Substring(5); // cut "W001 " after each reply
                    // After the prefix is cut, index 0 holds the sign; only '-' negates, and any
                    // other character leaves the value positive.
                    string sign = reply.Substring(0, 1);
                    reply = reply.Substring(1);
                    // Lower-casing lets both "kg" and "KG" be stripped, and the default number
                    // style allows the blanks left around the number. Example: "     12.345 kg"
                    // becomes 12.345, or -12.345 if the sign was '-'.
                    decimal nettoGewicht = decimal.Parse(reply.ToLower().Replace("kg", ""), CultureInfo.InvariantCulture);
                    if (sign == "-")
                        nettoGewicht = decimal.MinusOne * nettoGewicht;

                    wReply.GewichtLesenReply = new GewichtLesenReply();
                    wReply.GewichtLesenReply.Bruttogewicht = nettoGewicht;
                    wReply.GewichtLesenReply.BruttoNegativ = (nettoGewicht < 0);
                    wReply.GewichtLesenReply.Nettogewicht = nettoGewicht;
                    wReply.GewichtLesenReply.Taragewicht = 0.0M;
                    wReply.GewichtLesenReply.Taracode = "";
                    wReply.GewichtLesenReply.Datum = DateTime.Now.ToShortDateString();
                    wReply.GewichtLesenReply.Zeit = DateTime.Now.ToShortTimeString();
                    // The unit is fixed to kg rather than read from the frame, and Input keeps the
                    // reply after the prefix and sign were removed.
                    wReply.GewichtLesenReply.Einheit = "kg";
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
