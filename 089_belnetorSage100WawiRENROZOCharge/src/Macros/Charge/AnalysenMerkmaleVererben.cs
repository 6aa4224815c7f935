/*
 * Triggers the data provider's AnalysenMerkmaleVererben operation with the tenant for one article,
 * variant and batch. Execute reads the article, batch and variant ID parameters and makes the
 * call. It then handles the outcome the same way as the copy macro: errors in its
 * ApplicationStateInfo cancel with a summary, and other entries are returned as _Warnungen.
 * Exceptions are logged and turned into a cancel that carries the exception message.
 */
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.Data.FromVbNet;
using belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.RTD.Properties;
using Renlarex.Core.Data;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.Shared.RealTimeData.Common;
using System;
using System.Linq;

namespace belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.RTD.Macros.Charge
{
  public class AnalysenMerkmaleVererben : MacroProcessBase
  {
    protected override string Name => this.GetType().Name;

    protected override NamedParameters Execute(
      NamedParameters parameters,
      ref bool cancel,
      ref string cancelMessage)
    {
      TraceLog.LogVerbose("MacroProcess.Execute '" + this.Name + "'");
      NamedParameters namedParameters1 = new NamedParameters();
      try
      {
        cancel = false;
        cancelMessage = string.Empty;
        string source1 = parameters.TryGetItem("_Artikelnummer")?.Value?.FormatUnQuoted();
        string source2 = parameters.TryGetItem("_Charge")?.Value?.FormatUnQuoted();
        string source3 = ConversionHelper.ToString((object) parameters.TryGetItem("_AuspraegungID")?.Value);
        int num = 0;
        if (!string.IsNullOrWhiteSpace(source3))
          num = source3.ToInt32();
        ApplicationStateInfo applicationStateInfo = new ApplicationStateInfo();
        // No count is taken from this call, so unlike the copy macros the result has no
        // _AnzahlKopiert entry.
        ChargenAnalysenDataProvider.AnalysenMerkmaleVererben(this.Mandant, source1, num, source2);
        if (applicationStateInfo.NumberOfErrors > 0)
        {
          ApplicationStateInfo errorsTmp = new ApplicationStateInfo();
          // The errors are copied into a separate ApplicationStateInfo so that the summary text is
          // built from the errors alone.
          applicationStateInfo.Errors.ForEach(p => errorsTmp.Add(p));
          string str = Resources.Action_AnalysenmerkmaleVererben + ": " + errorsTmp.GetDescriptionSummary();
          errorsTmp.Clear();
          TraceLog.LogError(str);
          cancel = true;
          cancelMessage = str;
          return namedParameters1;
        }
        if (applicationStateInfo.Any<ApplicationStateInfoItem>())
        {
          string str = Resources.Action_AnalysenmerkmaleVererben + ": " + applicationStateInfo.GetDescriptionSummary();
          TraceLog.LogWarning(str);
          NamedParameter message = new NamedParameter("_Warnungen", str);
          namedParameters1.Add(message);
        }
        // On success the result holds at most the _Warnungen entry.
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
