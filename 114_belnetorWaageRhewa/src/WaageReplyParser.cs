/*
 * Turns the raw text a scale sends back into a WaageReply. ParseReply first rejects replies no
 * longer than the request, then maps four error endings to exceptions, and for weight reads
 * extracts the gross, net and tare values through GetVal. Every exception along the way, including
 * missing tags or unparsable numbers, becomes an error reply through CreateReplyFromException
 * rather than escaping to the caller.
 */
using belnetor.Waage.Core;
using belnetor.Waage.Rhewa.Properties;
using System;
using System.Globalization;

namespace belnetor.Waage.Rhewa
{
    class WaageReplyParser
    {
        internal static WaageReply ParseReply(string request, string commReply, bool gewichtLesen)
        {
            try
            {
                // A reply must be longer than the command that produced it, e.g. a four-character
                // request needs at least five characters back; a null reply throws here and is
                // caught below.
                if (commReply.Length > request.Length)
                {
                    // The %!> ending is excluded here so it reaches the unknown-command branch
                    // further down, since it also ends with !>.
                    if (commReply.EndsWith("!>") && !commReply.EndsWith("%!>"))
                    {
                        throw new Exception(Resources.ErrUnsuccessful);
                    }
                    else if (commReply.EndsWith("\">"))
                    {
                        throw new Exception(Resources.ErrWrongReplyLength);
                    }
                    else if (commReply.EndsWith("%!>"))
                    {
                        throw new Exception(Resources.ErrUnknownCommand);
                    }
                    else if (commReply.EndsWith("#>"))
                    {
                        throw new Exception(Resources.ErrNoStopChar);
                    }
                    else if (gewichtLesen)
                        return ParseGewichtLesen(request, commReply);
                }
                else
                {
                    throw new Exception(Resources.ErrIncompleteFeedback);
                }
            }
            catch (Exception ex)
            {
                return CreateReplyFromException(request, ex);
            }
            // a reply to a command that reads no weight, without an error ending
            return new WaageReply { MessageType = MessageType.OK, Request = request, Reply = commReply };
        }

        /// <summary>
        /// Reads the number written just before the first occurrence of the tag prm, keeping only
        /// the text after the last &gt; in front of it; e.g. for "&lt;x&gt;12.5&lt;GB&gt;" and
        /// "&lt;GB&gt;" the text before the tag is "&lt;x&gt;12.5" and the result is 12.5. A
        /// missing tag throws, which ParseReply turns into an error reply.
        /// </summary>
        private static decimal GetVal(string input, string prm)
        {
            if (input.IndexOf(prm) == -1)
                throw new ArgumentNullException(string.Format("Parameter '{0}' not found", prm));
            string retval = input.Substring(0, input.IndexOf(prm));
            retval = retval.Replace(prm, "");
            if (retval.IndexOf(">") > -1)
                retval = retval.Substring(retval.LastIndexOf(">") + 1);
            // Invariant format so a dot is the decimal separator whatever the machine's culture
            // is.
            return Decimal.Parse(retval, CultureInfo.InvariantCulture.NumberFormat);
        }

        private static int GetValInt(string input, string prm)
        {
            if (input.IndexOf(prm) == -1)
                throw new ArgumentNullException(string.Format("Parameter '{0}' not found", prm));
            string retval = input.Substring(0, input.IndexOf(prm));
            retval = retval.Replace(prm, "");
            if (retval.IndexOf(">") > -1)
                retval = retval.Substring(retval.LastIndexOf(">") + 1);
            // Unlike GetVal, this parses with the current culture.
            return Int32.Parse(retval);
        }

        internal static WaageReply ParseGewichtLesen(string command, string commReply)
        {
            // All three weights must be present; the first missing one aborts the whole reply.
            WaageReply rObj = new WaageReply
            {
                GewichtLesenReply = new GewichtLesenReply
                {
                    Bruttogewicht = GetVal(commReply, "<GB>"),
                    Nettogewicht = GetVal(commReply, "<GN>"),
                    Taragewicht = GetVal(commReply, "<GS>")
                },
                MessageType = MessageType.OK,
                Request = command,
                Reply = commReply
            };
            // The ident number is optional and is read only when its tag appears.
            if (commReply.IndexOf("<In>") > -1)
                rObj.GewichtLesenReply.IdentNummer = GetValInt(commReply, "<In>");
            return rObj;
        }

        internal static WaageReply CreateReplyFromException(string request, Exception ex)
        {
            // Error replies carry the exception text as Message but no Reply text.
            WaageReply reply = new WaageReply { Request = request };
            reply.MessageType = MessageType.Error;
            reply.Message = ex.Message;
            return reply;
        }
    }
}
