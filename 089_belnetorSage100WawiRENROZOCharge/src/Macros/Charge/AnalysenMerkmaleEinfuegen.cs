/*
 * Runs as a macro process that copies default analysis characteristics for an article, variant,
 * batch and account, using a copy mode supplied by the caller. Execute reads the named input
 * parameters, converts the variant ID and mode to numbers, and passes them with the tenant to
 * AnalysenHelper.AnalysenMerkmaleCopyDefaults. Problems collected in an ApplicationStateInfo
 * decide the outcome. Errors cancel the macro with a summary message, and other entries become a
 * _Warnungen output. On success the copied count is returned as _AnzahlKopiert.
 */
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.RTD.Helper;
using belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.RTD.Properties;
using Renlarex.Core.Data;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.Shared.RealTimeData.Common;
using Renlarex.Shared.RealTimeData.Common.Enumerations;
using System;
using System.Linq;
using belnetor.RENROZO.Chargen;
using belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.Helper;

namespace belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.RTD.Macros.Charge
{
  public class AnalysenMerkmaleEinfuegen : MacroProcessBase
  {
    /// <summary>
    /// Uses the runtime type name, so log lines carry the name of the concrete class.
    /// </summary>
    protected override string Name => this.GetType().Name;

    protected override NamedParameters Execute(
      NamedParameters parameters,
      ref bool cancel,
      ref string cancelMessage)
    {
      TraceLog.LogVerbose("MacroProcess.Execute '" + this.Name + "'");
      // This result collection is returned from every exit path; on the error and exception paths
      // nothing has been added to it, so it comes back empty.
      NamedParameters namedParameters1 = new NamedParameters();
      try
      {
        cancel = false;
        cancelMessage = string.Empty;
        // The null-conditional reads let a missing parameter arrive as null instead of throwing,
        // and the helper receives those nulls unchanged.
        string source1 = parameters.TryGetItem("_Artikelnummer")?.Value?.FormatUnQuoted();
        string source2 = parameters.TryGetItem("_Charge")?.Value?.FormatUnQuoted();
        string source3 = ConversionHelper.ToString((object) parameters.TryGetItem("_AuspraegungID")?.Value);
        int num1 = 0;
        // A blank or missing variant ID is not parsed and stays 0.
        if (!string.IsNullOrWhiteSpace(source3))
          num1 = source3.ToInt32();
        string source4 = parameters.TryGetItem("_Konto")?.Value?.FormatUnQuoted();
        string source5 = ConversionHelper.ToString((object) parameters.TryGetItem("_Modus")?.Value);
        ChargenAnalysenEnum.AnalysenCopyModes? nullable1 = new ChargenAnalysenEnum.AnalysenCopyModes?();
        if (!string.IsNullOrWhiteSpace(source5))
          nullable1 = new ChargenAnalysenEnum.AnalysenCopyModes?((ChargenAnalysenEnum.AnalysenCopyModes) source5.ToInt32());
        int num2 = 0;
        ApplicationStateInfo applicationStateInfo = new ApplicationStateInfo();
        if (!nullable1.HasValue)
          applicationStateInfo.AppendError(25020, "Parameter '_Modus' nicht angegeben.");
        else
          num2 = AnalysenHelper.AnalysenMerkmaleCopyDefaults(this.Mandant, source1, num1, source2, source4, nullable1.Value);
        TraceLog.LogVerbose(string.Format("Macroprozesses '{0}' - Anzahl Merkmale kopiert: {1}", (object) this.Name, (object) num2));
        if (applicationStateInfo.NumberOfErrors > 0)
        {
          ApplicationStateInfo errorsTmp = new ApplicationStateInfo();
          applicationStateInfo.Errors.ForEach(p => errorsTmp.Add(p));
          string str = Resources.Action_AnalysenmerkmaleKopieren + ": " + errorsTmp.GetDescriptionSummary();
          errorsTmp.Clear();
          TraceLog.LogError(str);
          cancel = true;
          cancelMessage = str;
          return namedParameters1;
        }
        if (applicationStateInfo.Any<ApplicationStateInfoItem>())
        {
          string str = Resources.Action_AnalysenmerkmaleKopieren + ": " + applicationStateInfo.GetDescriptionSummary();
          TraceLog.LogWarning(str);
          NamedParameter message = new NamedParameter("_Warnungen", str);
          namedParameters1.Add(message);
        }
        NamedParameter namedParameter = new NamedParameter("_AnzahlKopiert", num2.ToString(), DataTypeSimple.Integer);
        namedParameters1.Add(namedParameter);
        return namedParameters1;
      }
      catch (Exception ex)
      {
        TraceLog.LogException(ex);
        cancel = true;
        cancelMessage = ex.Message;
        return namedParameters1;
      }
    }

    protected override void Prepare()
    {
    }
  }
}
