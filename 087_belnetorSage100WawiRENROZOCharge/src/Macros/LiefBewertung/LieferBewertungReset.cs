/*
 * Resets supplier ratings for a supplier range from a given date onward by passing a
 * LiefBewertungKeyItem to LiefBewertungManager.ResetBewertung. Unlike the batch macros, it returns
 * the incoming parameters unchanged. Failures are reported only through cancel and the exception
 * message, after being logged.
 */
using Renlarex.Shared.RealTimeData.Common;
using Renlarex.Core.Data;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using System;
using Renlarex.Shared.RealTimeData.Common.Enumerations;
using belnetor.Sage100.Wawi.RENROZO.Chargen.LiefBewertung;
using belnetor.Sage100.Integration.Logging;
using Renlarex.Core.Tools;

namespace belnetor.Sage100.Wawi.RENROZO.Chargen.RealTimeData.Macros.LiefBewertung;

public class LieferBewertungReset : MacroProcessBase
{
    protected override string Name => "LieferBewertungReset";

    protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
    {
        try
        {
            // Either bound of the supplier range may be null when its parameter is missing, and it
            // is handed to the manager as is.
            string? vonLieferant = parameters.TryGetItem("LieferantVon")?.Value?.FormatUnQuoted();
            string? bisLieferant = parameters.TryGetItem("LieferantBis")?.Value?.FormatUnQuoted();
            // The date is read without null-conditional access, so a missing date parameter ends
            // in the catch below and cancels the macro.
            DateTime datum = parameters.TryGetItem("DatumAbLieferantenbewertung").Value.ToDateTime();

            var manager = new LiefBewertungManager(Mandant, null);
            manager.ResetBewertung(new LiefBewertungKeyItem()
            {
                LieferantVon = vonLieferant,
                LieferantBis = bisLieferant,
                DatumAbLieferantenbewertung = datum
            });
        }
        catch (Exception ex)
        {
            cancel = true;
            cancelMessage = ex.Message;

            TraceLog.LogException(ex);
        }

        // The input parameters are returned both after success and after a caught failure.
        return parameters;
    }

    protected override void Prepare()
    {

    }
}
