/*
 * Implements a macro process that looks up an analysis characteristic by the MerkmalID parameter
 * and returns its settings as output parameters. Without an ID it returns only _MerkmalType 0 and
 * does not cancel. With an ID it loads the item through ErfassungsHelper.GetAnalysenMerkmalItem. A
 * found item yields its ID, type, decimal places, nullable flag, combobox mode and combobox
 * source. A missing item records an error that cancels processing with a summary message, and
 * exceptions are logged and also cancel.
 */
using System;
using System.Collections.Generic;
using System.Linq;

using Renlarex.Core.Tools;

using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.Shared.RealTimeData.Common;
using Renlarex.Core.Data;

using belnetor.Sage100.Wawi.RENROZO.Chargen.Entities;
using Renlarex.Shared.RealTimeData.Common.Enumerations;
using MacroProcess = Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;

namespace belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.RTD.Macros.KontoAnalysen
{
  public class ChangeAnalysenMerkmal : Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess.MacroProcessBase
  {
    protected override string Name => this.GetType().Name;

    protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
    {
      belnetor.Sage100.Integration.Logging.TraceLog.LogVerbose($"{nameof(MacroProcess)}.{nameof(Execute)} '{this.Name}'");

      NamedParameters Result = new NamedParameters();

      try
      {
        cancel = false;
        cancelMessage = string.Empty;

        string sMerkmalID = ConversionHelper.ToString(parameters.TryGetItem("ID")?.Value);
        int? ndMerkmalID = null;
        sMerkmalID = ConversionHelper.ToString(parameters.TryGetItem("MerkmalID")?.Value);
        // A blank or missing MerkmalID leaves ndMerkmalID null, which takes the early return
        // below, while "12" becomes 12.
        if (!string.IsNullOrWhiteSpace(sMerkmalID)) ndMerkmalID = sMerkmalID.ToInt32();

        ApplicationStateInfo msgs = new ApplicationStateInfo();

        NamedParameter newMacroPara = null;

        if (!ndMerkmalID.HasValue)
        { // keine Auswahl in Dialog WerteErfassungKto
          // Type 0 is the caller's signal that nothing was selected; no other parameter is set and
          // cancel stays false.
          newMacroPara = new NamedParameter("_MerkmalType", 0.ToString(true), DataTypeSimple.Decimal);
          Result.Add(newMacroPara);
          return Result;
        }

        // ndMerkmalID has a value here, so GetValueOrDefault yields the selected ID and never the
        // fallback 0.
        AnalysenMerkmaleItem ame = belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.RTD.Helper.ErfassungsHelper.GetAnalysenMerkmalItem(this.Mandant, ndMerkmalID.GetValueOrDefault());
        if (ame == null)
        {
          msgs.AppendError(25020, $"Analysenmerkmal '{ndMerkmalID}' nicht vorhanden.");
        }
        else
        {
          newMacroPara = new NamedParameter("_MerkmalID", ame.MerkmalID.ToString(true), DataTypeSimple.Decimal);
          Result.Add(newMacroPara);

          // Enum settings are sent as their integer values, so a null Type becomes 0; Nks and
          // ComboBoxMode fall back to 0 the same way.
          newMacroPara = new NamedParameter("_MerkmalType", ((int)ame.Type.GetValueOrDefault()).ToString(true), DataTypeSimple.Decimal);
          Result.Add(newMacroPara);

          newMacroPara = new NamedParameter("_MerkmalNks", ame.Nks.GetValueOrDefault().ToString(true), DataTypeSimple.Decimal);
          Result.Add(newMacroPara);

          // The nullable flag is the only setting sent with the Boolean data type.
          newMacroPara = new NamedParameter("_MerkmalNullable", ame.Nullable.ToString(true), DataTypeSimple.Boolean);
          Result.Add(newMacroPara);

          newMacroPara = new NamedParameter("_MerkmalComboboxMode", ((int)ame.ComboBoxMode.GetValueOrDefault()).ToString(true), DataTypeSimple.Decimal);
          Result.Add(newMacroPara);

          // The combobox source is sent as a String, unlike the numeric settings before it.
          newMacroPara = new NamedParameter("_MerkmalComboboxSource", ame.ComboBoxSource.ToString(true), DataTypeSimple.String);
          Result.Add(newMacroPara);
        }

        if (msgs.NumberOfErrors > 0)
        {
          // Only an unknown ID reaches this branch, so Result is still empty when the cancel is
          // returned.
          ApplicationStateInfo errorsTmp = new ApplicationStateInfo();
          msgs.Errors.ForEach(p => errorsTmp.Add(p));

          string strAktion = Properties.Resources.Action_AnalysenmerkmalZuweisen;
          string strMsg = $"{strAktion}: " + errorsTmp.GetDescriptionSummary();
          errorsTmp.Clear();

          belnetor.Sage100.Integration.Logging.TraceLog.LogError(strMsg);

          cancel = true;
          cancelMessage = strMsg;
          return Result;
        }
        else if (msgs.Any())
        {
          // Warnings do not cancel; they travel back as _Warnungen beside the characteristic
          // settings.
          string strAktion = Properties.Resources.Action_AnalysenmerkmalZuweisen;
          string strMsg = $"{strAktion}: " + msgs.GetDescriptionSummary();

          belnetor.Sage100.Integration.Logging.TraceLog.LogWarning(strMsg);
          NamedParameter newProcessPara = new NamedParameter("_Warnungen", strMsg, DataTypeSimple.String);
          Result.Add(newProcessPara);
        }
      }
      catch (Exception ex)
      {
        // The exception text becomes the cancel message, and the client is told to stop
        // processing.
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
