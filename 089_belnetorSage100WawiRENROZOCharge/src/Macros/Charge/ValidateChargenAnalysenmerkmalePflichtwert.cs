/*
 * Checks a batch's mandatory analysis characteristics. A ChargeItem built from the article,
 * variant ID and batch parameters goes to
 * AnalysenHelper.ValidateChargenAnalysenmerkmalePflichtfeld. The resulting CheckType is stored as
 * an integer under _CheckModus in the incoming parameters, which are then handed back to the
 * caller.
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
  public class ValidateChargenAnalysenmerkmalePflichtwert : MacroProcessBase
  {
    protected override string Name => nameof (ValidateChargenAnalysenmerkmalePflichtwert);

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
        CheckType analysenPflichtfeld = AnalysenHelper.ValidateChargenAnalysenmerkmalePflichtfeld(this.Mandant, chargeItem);
        parameters.SetParameter("_CheckModus", (object) analysenPflichtfeld.ToInt32());
      }
      catch (Exception ex)
      {
        // An exception from building the item or from the check cancels the macro with its
        // message; the parameters come back without a new _CheckModus value.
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
