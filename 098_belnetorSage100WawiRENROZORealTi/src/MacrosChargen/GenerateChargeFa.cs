/*
 * Generates a charge number and expiry date for the document whose id arrives in "_BelId" and
 * hands them back to the macro caller through the same parameter collection. It reads the optional
 * inputs Charge, ChargeExtern, Verfallsdatum and _SaveFA and passes them to an FaBelegHelper built
 * for the current Mandant. The generated values are then written as "_ChargeGenerated" and
 * "_VerfallsdatumGenerated". Every failure, including a missing id, is reported through cancel and
 * cancelMessage, and the parameters are returned on every path.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using belnetor.Sage100.Wawi.RENROZO.Chargen;
using Renlarex.Core.Tools;
using Renlarex.Shared.RealTimeData.Common;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using belnetor.RENROZO.Chargen;
using belnetor.Sage100.Wawi.RENROZO.Paletten;
using belnetor.Shared.Data;

namespace belnetor.Sage100.Wawi.RENROZO.RealTimeData.MacrosChargen
{
  public class GenerateChargeFa : MacroProcessBase
  {
    protected override string Name => "GenerateChargeFa";

    /// <summary>
    /// Erzeugt Charge und Verfallsdatum für den FA-Satz
    /// </summary>
    protected override NamedParameters Execute(
      NamedParameters parameters,
      ref bool cancel,
      ref string cancelMessage)
    {
      try
      {
        cancel = false;
        cancelMessage = string.Empty;

        // _BelId is the only required input, and a missing key throws. The catch below turns that
        // into a cancel whose message is the exception text.
        if (!((IEnumerable<NamedParameter>) parameters).Any<NamedParameter>(p => p.Name == "_BelId"))
          throw new ArgumentNullException("_BelId");

        var itemId = parameters.TryGetItem("_BelId");

        // When Charge, ChargeExtern or Verfallsdatum is absent, the helper receives an empty
        // string or DateTime.MinValue in its place.
        var charge = "";
        var chargeExtern = "";
        var verfallsdatum = DateTime.MinValue;
        // Saving defaults to true when _SaveFA is absent. Only an _SaveFA value that converts to
        // false turns saving off.
        bool speichern = (!((IEnumerable<NamedParameter>)parameters).Any<NamedParameter>(p => p.Name == "_SaveFA") || parameters.TryGetItem("_SaveFA").Value.ToBoolean());
        if (((IEnumerable<NamedParameter>)parameters).Any<NamedParameter>(p => p.Name == "Charge"))
          charge = parameters.TryGetItem("Charge").Value;
        if (((IEnumerable<NamedParameter>)parameters).Any<NamedParameter>(p => p.Name == "ChargeExtern"))
          chargeExtern = parameters.TryGetItem("ChargeExtern").Value;
        if (((IEnumerable<NamedParameter>)parameters).Any<NamedParameter>(p => p.Name == "Verfallsdatum"))
          verfallsdatum = parameters.TryGetItem("Verfallsdatum").Value.ToDateTime();

        // The _BelId value is unquoted and converted to an Int32 before it is used to build the
        // helper for this record.
        FaBelegHelper paletteHelper = new FaBelegHelper(Mandant, itemId.Value.FormatUnQuoted().ToInt32());
                belnetor.RENROZO.Chargen.ChargeItem result = paletteHelper.GenerateChargeMhd(charge, verfallsdatum, chargeExtern, speichern);

                // A null result adds no generated keys and returns the parameters unchanged.
                if (result == null)
                  return parameters;

                parameters.SetParameter("_ChargeGenerated", result.Charge);
                // Only the date part of the expiry is returned. When the result has no expiry, an
                // empty string is stored so the key still exists after any non-null result.
                parameters.SetParameter("_VerfallsdatumGenerated", result.Verfallsdatum.HasValue ? (object)result.Verfallsdatum.Value.Date : "");

        return parameters;
      }
      catch (Exception ex)
      {
        // Any exception, including argument and conversion errors above, cancels the macro without
        // rethrowing.
        cancel = true;
        cancelMessage = ex.Message;
        return parameters;
      }
    }

    protected override void Prepare()
    {
    }
  }
}
