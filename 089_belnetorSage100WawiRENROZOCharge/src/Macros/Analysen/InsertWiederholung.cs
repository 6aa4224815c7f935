/*
 * Implements a macro process that creates the analysis records for a repeat sample of an article
 * and batch. Execute reads the underscore-prefixed parameters and requires _WiederholungsTyp. It
 * passes the rest to AnalysenHelper.AnalysenMerkmaleCopyDefaults with status 0, no position ID and
 * the Fill_Values copy mode. Errors cancel client processing with a summary message, and other
 * messages are returned as _Warnungen. The insert count comes back as _AnzahlNeu, and any
 * exception is logged and turned into a cancel.
 */
using System;
using System.Linq;

using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.Shared.RealTimeData.Common;
using Renlarex.Core.Data;
using Renlarex.Core.Tools;
using Renlarex.Shared.RealTimeData.Common.Enumerations;

using belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.RTD.Helper;
using belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.RTD.Helper;
using MacroProcess = Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using belnetor.RENROZO.Chargen;

namespace belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.RTD.Macros.Analysen
{
  public  class InsertWiederholung : Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess.MacroProcessBase
  {

    protected override string Name => this.GetType().Name;

    protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
    {
      belnetor.Sage100.Integration.Logging.TraceLog.LogVerbose($"{nameof(MacroProcess)}.{nameof(Execute)} '{this.Name}'");

      NamedParameters Result = new NamedParameters();

      try
      {
        // Both ref outputs are reset first, so a caller sees no cancel unless a later step sets
        // it.
        cancel = false;
        cancelMessage = string.Empty;

        string sArtikelnummer = parameters.TryGetItem("_Artikelnummer")?.Value?.FormatUnQuoted();
        string sCharge = parameters.TryGetItem("_Charge")?.Value?.FormatUnQuoted();
        string sAuspraegungID = ConversionHelper.ToString(parameters.TryGetItem("_AuspraegungID")?.Value);
        int auspraegungId = 0; // Eine Wiederholungsprobe hat (immer) den WiederholungsStatus 0 oder 1 -> AuspraegungsId = 0
        // A blank or missing _AuspraegungID leaves the default, and a value such as "5" becomes 5.
        if (!string.IsNullOrWhiteSpace(sAuspraegungID)) auspraegungId = sAuspraegungID.ToInt32();

        string wiederholungsTyp = parameters.TryGetItem("_WiederholungsTyp")?.Value?.FormatUnQuoted();
        string probenPalette = parameters.TryGetItem("_ProbenPalette")?.Value?.FormatUnQuoted();
        string probenQuelle = parameters.TryGetItem("_ProbenQuelle")?.Value?.FormatUnQuoted();

        ApplicationStateInfo msgs = new ApplicationStateInfo();

        int analysenInserted = 0;

        // Without a repeat type no copy is attempted, analysenInserted stays 0, and this error
        // cancels the call below.
        if (string.IsNullOrEmpty(wiederholungsTyp)) msgs.AppendError(25020, "Parameter '_WiederholungsTyp' nicht angegeben.");
        else
        {
          // Palette and source are passed on as given, including null when those parameters are
          // absent; the helper's return value is taken as the number of inserted analyses.
          analysenInserted = belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.Helper.AnalysenHelper.AnalysenMerkmaleCopyDefaults(
            this.Mandant,
            sArtikelnummer,
            auspraegungId,
            sCharge,
            ndPositionID: null,
            nStatus: 0 ,
            wiederholungsTyp,
            analysenInstanz: probenPalette,
            nAnalysenInstanzID: probenQuelle,
            copyMode: ChargenAnalysenEnum.AnalysenCopyModes.Fill_Values
          );
        }
        

        if (msgs.NumberOfErrors > 0)
        {
          // Only the entries in msgs.Errors are copied, so the cancel message summarises errors
          // and leaves out any non-error messages.
          ApplicationStateInfo errorsTmp = new ApplicationStateInfo();
          msgs.Errors.ForEach(p => errorsTmp.Add(p));

          string strAktion = Properties.Resources.Action_AnalysenWiederholung;
          string strMsg = $"{strAktion}: " + errorsTmp.GetDescriptionSummary();
          errorsTmp.Clear();

          belnetor.Sage100.Integration.Logging.TraceLog.LogError(strMsg);

          cancel = true;
          cancelMessage = strMsg;
          // Returning here means _AnzahlNeu is never added on the cancel path.
          return Result;
        }
        else if (msgs.Any())
        {
          string strAktion = Properties.Resources.Action_AnalysenWiederholung;
          string strMsg = $"{strAktion}: " + msgs.GetDescriptionSummary();

          belnetor.Sage100.Integration.Logging.TraceLog.LogWarning(strMsg);
          NamedParameter newProcessPara = new NamedParameter("_Warnungen", strMsg, DataTypeSimple.String);
          Result.Add(newProcessPara);
        }

        // The count is sent as a Decimal parameter even though it is an integer.
        NamedParameter AnzahlNeu = new NamedParameter("_AnzahlNeu", analysenInserted.ToString(true), DataTypeSimple.Decimal);
        Result.Add(AnzahlNeu);
      }
      catch (Exception ex)
      {
        // The exception text becomes the cancel message, and Result is returned with whatever it
        // held at that point.
        belnetor.Sage100.Integration.Logging.TraceLog.LogException(ex);
        // fehlgeschlagen => Processing auf dem Client abbrechen.
        cancel = true;
        cancelMessage = ex.Message;
      }

      return Result;
    }

    protected override void Prepare()
    {
    }

  }
}
