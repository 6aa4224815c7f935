/*
 * Copies the analysis characteristics of a source account to target accounts, which are chosen by
 * a single account or an account group and optionally limited to an article number range. Execute
 * first validates the parameters and collects every problem in one ApplicationStateInfo. It calls
 * ArtikelAnalysenMerkmaleKtoData.CopyAnalysenMerkmaleKto only when no problem was found. The
 * copied count is added as _AnzahlKopiert before the outcome is judged. Errors then cancel the
 * macro with a summary, while other entries come back as _Warnungen.
 */
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.Data;
using belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.RTD.Properties;
using Renlarex.Core.Data;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.Shared.RealTimeData.Common;
using Renlarex.Shared.RealTimeData.Common.Enumerations;
using System;
using System.Linq;

namespace belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.RTD.Macros.KontoAnalysen
{
  public class CopyAnalysenMerkmaleKto : MacroProcessBase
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
        string source = parameters.TryGetItem("pKto_Quelle")?.Value?.FormatUnQuoted();
        string source1 = parameters.TryGetItem("pArtikelnummer_QuelleVon")?.Value?.FormatUnQuoted();
        string source2 = parameters.TryGetItem("pArtikelnummer_QuelleBis")?.Value?.FormatUnQuoted();
        string source3 = parameters.TryGetItem("pKtoGruppe")?.Value?.FormatUnQuoted();
        string source4 = parameters.TryGetItem("pKto")?.Value?.FormatUnQuoted();
        string source5 = parameters.TryGetItem("pUeberschreiben")?.Value?.FormatUnQuoted();
        // Overwriting is requested through this flag, but the macro accepts only false; a value of
        // true is recorded as an error below.
        bool bUeberschreiben = source5.ToBoolean();
        ApplicationStateInfo applicationStateInfo = new ApplicationStateInfo();
        int num = 0;
        // The checks do not stop at the first failure, so several errors are summarised together;
        // for example, an empty pKto_Quelle with no target gives two 25020 errors.
        if (bUeberschreiben)
          applicationStateInfo.AppendError(25020, "Vorhandene Datensätze überschreiben wird nicht unterstützt.");
        if (string.IsNullOrWhiteSpace(source))
          applicationStateInfo.AppendError(25020, "Parameter 'pKto_Quelle' nicht angegeben.");
        // A target is required, and either pKtoGruppe or pKto is enough; the article range bounds
        // are not checked.
        if (string.IsNullOrWhiteSpace(source3) && string.IsNullOrWhiteSpace(source4))
          applicationStateInfo.AppendError(25020, "Parameter 'pKtoGruppe' oder 'pKto' nicht angegeben.");
        if (applicationStateInfo.NumberOfErrors == 0)
          num = ArtikelAnalysenMerkmaleKtoData.CopyAnalysenMerkmaleKto(this.Mandant, source, source1, source2, source4, source3);
        TraceLog.LogVerbose(string.Format("Macroprozesses '{0}' - Anzahl Merkmale kopiert: {1}", (object) this.Name, (object) num));
        // This entry is added before the error check, so a cancelled result still reports 0.
        NamedParameter namedParameter = new NamedParameter("_AnzahlKopiert", num.ToString(), DataTypeSimple.Integer);
        namedParameters1.Add(namedParameter);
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
