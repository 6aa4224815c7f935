/*
 * Carries a driver's answer to one command and the weights parsed from it. FromException turns a
 * caught exception into an error reply that holds only the message and type.
 */
using System;

namespace belnetor.Waage.Core;

/// <summary>
/// A driver's answer to one command: what was sent, what came back, and the weights read from it.
/// </summary>
public class WaageReply
{
    public string Request { get; set; }
    public string Reply { get; set; }
    public string Message { get; set; }
    public MessageType MessageType { get; set; }
    public GewichtLesenReply GewichtLesenReply { get; set; }

    /// <summary>
    /// Request, Reply and GewichtLesenReply stay null here, so a caller reading weights has to
    /// check MessageType or null first.
    /// </summary>
    public static WaageReply FromException(Exception ex)
    {
        return new WaageReply()
        {
            MessageType = MessageType.Error,
            Message = ex.Message
        };
    }
}

/// <summary>
/// Holds the fields of one weight reading plus, for counting, a reference weight, its id and a
/// count. Datum and Zeit are kept as strings and are not parsed into date types.
/// </summary>
public class GewichtLesenReply
{
    public int FehlerCode { get; set; }
    public bool InBewegung { get; set; }
    public bool BruttoNegativ { get; set; }
    public string Datum { get; set; }
    public string Zeit { get; set; }
    public int IdentNummer { get; set; }
    public int WaagenNummer { get; set; }
    public decimal Bruttogewicht { get; set; }
    public decimal Taragewicht { get; set; }
    public decimal Nettogewicht { get; set; }
    public string Einheit { get; set; }
    public string Taracode { get; set; }
    public int Waegebereich { get; set; }
    public int TerminalNr { get; set; }
    public int Pruefziffer { get; set; }
    public string Input { get; set; }
    public int ProtokollId { get; set; }
    public int WaageId { get; set; }
    public decimal ReferenzGewicht { get; set; }
    public string ReferenzGewichtId { get; set; }
    public decimal Anzahl { get; set; }
}
