/*
 * Checks whether a batch's analysis characteristics lie outside tolerance. Execute builds a
 * ChargeItem from the article, variant ID and batch parameters and asks AnalysenHelper for a
 * CheckType. The result is written back as an integer under _CheckModus into the caller's own
 * parameters, and those same parameters are returned.
 */
using belnetor.RENROZO.Chargen;
using belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.RTD.Helper;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.Shared.RealTimeData.Common;
using System;
using belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.Helper;

namespace belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.RTD.Macros.Charge
{
  public class ValidateChargenAnalysenmerkmaleAusserToleranz : MacroProcessBase
  {
    protected override string Name => nameof (ValidateChargenAnalysenmerkmaleAusserToleranz);

    protected override NamedParameters Execute(
      NamedParameters parameters,
      ref bool cancel,
      ref string cancelMessage)
    {
      try
      {
        ChargeItem chargeItem = new ChargeItem()
        {
          Artikel = ConversionHelper.ToString((object) parameters.TryGetItem("_Artikelnummer").Value),
          AuspraegungId = parameters.TryGetItem("_AuspraegungID").Value.ToInt32(),
          Charge = ConversionHelper.ToString((object) parameters.TryGetItem("_Charge").Value)
        };
        CheckType AnalysenAusserTolleranz = AnalysenHelper.ValidateChargenAnalysenmerkmaleAusserToleranz(this.Mandant, chargeItem);
        parameters.SetParameter("_CheckModus", (object) AnalysenAusserTolleranz.ToInt32());
      }
      catch (Exception ex)
      {
        // Any exception, whether from reading and converting the parameters or from the check
        // itself, cancels the macro with the exception message; the parameters are still returned.
        cancel = true;
        cancelMessage = ex.Message;
      }
      return parameters;
    }

    protected override void Prepare()
    {
    }
  }
}
