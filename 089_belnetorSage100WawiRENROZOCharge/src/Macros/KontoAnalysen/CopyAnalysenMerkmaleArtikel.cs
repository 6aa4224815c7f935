/*
 * Implements a macro process that copies analysis characteristics for an account. It passes the
 * account, a source article with an optional variant ID and two target article bounds to
 * ArtikelAnalysenMerkmaleKtoData.CopyAnalysenMerkmaleArtikel. Execute first rejects the overwrite
 * option and requires pKto and pArtikelnummer, collecting each problem as an error. The copy runs
 * only when no error was found, and its result is logged and returned as _AnzahlKopiert. Errors
 * cancel client processing with a summary, other messages come back as _Warnungen, and exceptions
 * are logged and also cancel.
 */
using System;
using System.Linq;

using Renlarex.Core.Tools;

using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.Shared.RealTimeData.Common;
using Renlarex.Core.Data;

using belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.Data;
using belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.RTD.Helper;
using Renlarex.Shared.RealTimeData.Common.Enumerations;
using MacroProcess = Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;

namespace belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.RTD.Macros.KontoAnalysen
{
  public class CopyAnalysenMerkmaleArtikel : Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess.MacroProcessBase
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

        string kto = parameters.TryGetItem("pKto")?.Value?.FormatUnQuoted();
        string strArtikelnummer = parameters.TryGetItem("pArtikelnummer")?.Value?.FormatUnQuoted();
        string sAuspraegungID = ConversionHelper.ToString(parameters.TryGetItem("pAuspraegungID")?.Value);
        int? auspraegungId = null;
        // A blank variant ID stays null here rather than 0, so the data call receives null for it.
        if (!string.IsNullOrWhiteSpace(sAuspraegungID)) auspraegungId = sAuspraegungID.ToInt32();
        string artikelnummerZielVon = parameters.TryGetItem("pArtikelnummer_ZielVon")?.Value?.FormatUnQuoted();
        string artikelnummerZielBis = parameters.TryGetItem("pArtikelnummer_ZielBis")?.Value?.FormatUnQuoted();
        bool overwriteExists = ConversionHelper.ToBoolean(parameters.TryGetItem("pUeberschreiben")?.Value?.FormatUnQuoted());

        ApplicationStateInfo msgs = new ApplicationStateInfo();

        int merkmaleInserted = 0;

        // Requesting overwrite is always an error, so a true pUeberschreiben cancels the call even
        // when every other parameter is valid.
        if (overwriteExists) msgs.AppendError(25020, "Vorhandene Datensätze überschreiben wird nicht unterstützt.");
        if (string.IsNullOrWhiteSpace(kto)) msgs.AppendError(25020, "Parameter 'pKto' nicht angegeben.");
        if (string.IsNullOrWhiteSpace(strArtikelnummer)) msgs.AppendError(25020, "Parameter 'pArtikelnummer' nicht angegeben.");

        // All checks run before this test, so one call reports every problem together; for
        // example, pUeberschreiben true with an empty pKto gives two errors and skips the copy.
        if (msgs.NumberOfErrors == 0)
        {
          merkmaleInserted = ArtikelAnalysenMerkmaleKtoData.CopyAnalysenMerkmaleArtikel(
            this.Mandant,
            kto,
            strArtikelnummer,
            auspraegungId,
            artikelnummerZielVon,
            artikelnummerZielBis
          );
        }

        belnetor.Sage100.Integration.Logging.TraceLog.LogVerbose($"Macroprozesses '{Name}' - Anzahl Merkmale kopiert: { merkmaleInserted}");

        // _AnzahlKopiert is added before the error check, so a cancelled call still returns it,
        // with 0 when the copy was skipped.
        NamedParameter AnzahlKopiert = new NamedParameter("_AnzahlKopiert", merkmaleInserted.ToString(true), DataTypeSimple.Decimal);
        Result.Add(AnzahlKopiert);

        if (msgs.NumberOfErrors > 0)
        {
          // Only the error entries are copied, so the cancel summary leaves out any non-error
          // messages.
          ApplicationStateInfo errorsTmp = new ApplicationStateInfo();
          msgs.Errors.ForEach(p => errorsTmp.Add(p));

          string strAktion = Properties.Resources.Action_AnalysenmerkmaleKopieren;
          string strMsg = $"{strAktion}: " + errorsTmp.GetDescriptionSummary();
          errorsTmp.Clear();

          belnetor.Sage100.Integration.Logging.TraceLog.LogError(strMsg);

          cancel = true;
          cancelMessage = strMsg;
          return Result;

        }
        else if (msgs.Any())
        {
          string strAktion = Properties.Resources.Action_AnalysenmerkmaleKopieren;
          string strMsg = $"{strAktion}: " + msgs.GetDescriptionSummary();

          belnetor.Sage100.Integration.Logging.TraceLog.LogWarning(strMsg);
          NamedParameter newProcessPara = new NamedParameter("_Warnungen", strMsg, DataTypeSimple.String);
          Result.Add(newProcessPara);
        }
      }
      catch (Exception ex)
      {
        // If the copy call throws, _AnzahlKopiert is not in Result, because it is added after that
        // call.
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
