/*
 * Tells the caller whether a document type needs a QS test report. It passes the document code
 * from "_Belegkennzeichen" and the entry type from "_Erfassungsart" to
 * BelegartHelper.QSPruefProtokoll. The answer is written as "TRUE" or "FALSE" into the existing
 * "_BelegartMitPruefProtokoll" parameter. The input collection is returned, and any exception
 * cancels the call with its message.
 */
namespace belnetor.Sage100.Wawi.RENROZO.Chargen.RealTimeData.Macros.Charge
{
    using System;
    using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
    using Sage100.Wawi.RENROZO.Helper;
    using Renlarex.Shared.RealTimeData.Common;
    using Renlarex.Core.Tools;
    using Renlarex.OfficeLine.Wawi.Tools;

    public class PruefProtokollQS : MacroProcessBase
    {
      #region Properties

      protected override string Name => "PruefProtokollQS";

      #endregion

      #region Methods

      protected override NamedParameters Execute(Renlarex.Shared.RealTimeData.Common.NamedParameters parameters, ref bool cancel, ref string cancelMessage)
      {
         try     
         {
            // Parameterermittlung
            var belegkennzeichen = parameters.TryGetItem("_Belegkennzeichen")?.Value?.FormatUnQuoted();
            // The entry type comes in as text and is cast to Erfassungsart after ToInt32, so its
            // numeric value must match the enum.
            var erfassungsart = (Erfassungsart)(parameters.TryGetItem("_Erfassungsart")?.Value?.FormatUnQuoted()).ToInt32();

            var qsPrPflichtig = BelegartHelper.QSPruefProtokoll(Mandant, belegkennzeichen, erfassungsart);
            // Writes into a parameter that the caller supplies instead of adding a new one, and
            // uses upper-case text, not a boolean type.
            parameters.TryGetItem("_BelegartMitPruefProtokoll").Value = qsPrPflichtig ? "TRUE" : "FALSE";

         }
         catch (Exception ex)
         {
            cancel = true;
            cancelMessage = ex.Message;
            Integration.Logging.TraceLog.LogException(ex);
         }
         return parameters;
      }

      protected override void Prepare()
      {
      }

      #endregion
   }
}
