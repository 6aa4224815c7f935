/*
 * Sends start, pause and end commands for a packing order to an electronic scale, retrying each
 * send up to a given number of times. All three methods follow one pattern. Each calls the
 * matching scale method with the document id as text, stops at the first reply that is not an
 * error, and returns quietly on success. After the last failed try it raises an
 * OfficeLineException, unless the error text contains "Timeout", in which case the method returns
 * as if the send had worked.
 */
using Renlarex.OfficeLine.Shared;

namespace belnetor.Sage100.Wawi.Waage.Helpers;

using System;
using belnetor.Waage.Core;

public static class WaageHelper
{
    #region Elektronische Waagenanbindung

    /// <summary>
    /// Waage: „Start“-Kommando senden.
    /// </summary>
    public static void WaageCommandStart(belnetor.Waage.Core.Waage waage, int belId, int waageCommunicationAttempts)
    {
        WaageReply waageReply = null;

        // waageCommunicationAttempts must be at least 1; with 0 the loop never runs and the reply
        // checked below stays null.
        for (var times = 0; times < waageCommunicationAttempts; times++)
        {
            waageReply = waage.VerpackVStart(Convert.ToString(belId));

            // Senden hat funktioniert...
            if (waageReply.MessageType != MessageType.Error) break;
        }

        // Only the last reply decides: with 3 attempts, a sequence of error, error, success
        // returns here.
        if (waageReply.MessageType != MessageType.Error) return;

        // An error reply without message text is reported with a generic message naming the scale
        // id.
        if (waageReply.Message is null)
            throw new OfficeLineException(string.Format(@"Senden Start-Commando für Waage {0} nicht möglich.",
                waage.WaageId));

        // Sonderbehandlung bei Funktionstest...
        if (!waageReply.Message.Contains(@"Timeout"))
            throw new OfficeLineException(waageReply.Message);
    }

    /// <summary>
    /// Waage: „Pause“-Kommando senden.
    /// </summary>
    public static void WaageCommandPause(belnetor.Waage.Core.Waage waage, int belId, int waageCommunicationAttempts)
    {
        WaageReply waageReply = null;

        // Same retry and error handling as the start command, with VerpackVPause as the scale
        // call.
        for (var times = 0; times < waageCommunicationAttempts; times++)
        {
            waageReply = waage.VerpackVPause(Convert.ToString(belId));

            // Senden hat funktioniert...
            if (waageReply.MessageType != MessageType.Error) break;
        }

        if (waageReply.MessageType != MessageType.Error) return;

        if (waageReply.Message is null)
            throw new OfficeLineException(string.Format(@"Senden Pause-Commando für Waage {0} nicht möglich.",
                waage.WaageId));

        // Sonderbehandlung bei Funktionstest...
        if (!waageReply.Message.Contains(@"Timeout"))
            throw new OfficeLineException(waageReply.Message);
    }

    /// <summary>
    /// Waage: „Ende“-Kommando senden.
    /// </summary>
    public static void WaageCommandEnde(belnetor.Waage.Core.Waage waage, int belId, int waageCommunicationAttempts)
    {
        WaageReply waageReply = null;

        // Same pattern again, sending VerpackVEnd.
        for (var times = 0; times < waageCommunicationAttempts; times++)
        {
            waageReply = waage.VerpackVEnd(Convert.ToString(belId));

            // Senden hat funktioniert...
            if (waageReply.MessageType != MessageType.Error) break;
        }

        if (waageReply.MessageType != MessageType.Error) return;

        if (waageReply.Message is null)
            throw new OfficeLineException(string.Format(@"Senden Ende-Commando für Waage {0} nicht möglich.",
                waage.WaageId));

        // Sonderbehandlung bei Funktionstest...
        if (!waageReply.Message.Contains(@"Timeout"))
            throw new OfficeLineException(waageReply.Message);
    }

    #endregion
}
