/*
 * Decides whether charge-analysis account entry should open and writes the decision to
 * "_ValidateOpen". All four control keys must be present, or the macro cancels. A manual entry
 * forces the result to true. Otherwise the answer comes entirely from
 * BelegartHelper.ChargenAnalysenKtoErfassung for the document type code (_Kennzeichen) and the
 * entry mode (Erfassungsart), with no article lookup.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Renlarex.Core.Tools;
using Renlarex.Shared.RealTimeData.Common;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.OfficeLine.Wawi.Tools;
using belnetor.Sage100.Wawi.RENROZO.Helper;

namespace belnetor.Sage100.Wawi.RENROZO.RealTimeData.MacrosChargen
{
  public class ValidateBelegartChargenAnalysenKto : MacroProcessBase
  {
    #region properties

    protected override string Name => "ValidateBelegartChargenAnalysenKto";

    #endregion

    protected override NamedParameters Execute(
      NamedParameters parameters,
      ref bool cancel,
      ref string cancelMessage)
    {
      try
      {
        cancel = false;
        cancelMessage = string.Empty;

        // Each key is required even though the incoming _ValidateOpen value is overwritten and
        // never read.
        if (!((IEnumerable<NamedParameter>) parameters).Any<NamedParameter>(p => p.Name == "_Kennzeichen"))
          throw new ArgumentNullException("Kennzeichen");

        if (!((IEnumerable<NamedParameter>) parameters).Any<NamedParameter>(p => p.Name == "_Erfassungsart"))
          throw new ArgumentNullException("Erfassungsart");

        if (!((IEnumerable<NamedParameter>) parameters).Any<NamedParameter>(p => p.Name == "_IstManuell"))
          throw new ArgumentNullException("IstManuell");

        if (!((IEnumerable<NamedParameter>) parameters).Any<NamedParameter>(p => p.Name == "_ValidateOpen"))
          throw new ArgumentNullException("ValidateOpen");

        // A manual entry skips the helper query entirely.
        if (parameters.TryGetItem("_IstManuell").Value.ToBoolean())
        {
          parameters.SetParameter("_ValidateOpen", true);
          return parameters;
        }

        string kennzeichen = ConversionHelper.ToString(parameters.TryGetItem("_Kennzeichen").Value);
        // The entry mode arrives as a number and is cast to the enum without a range check.
        Erfassungsart erfassungsart = (Erfassungsart) parameters.TryGetItem("_Erfassungsart").Value.ToInt16();

        // The helper's boolean is stored unchanged.
        bool isOpen = BelegartHelper.ChargenAnalysenKtoErfassung(Mandant, kennzeichen, erfassungsart);

        parameters.SetParameter("_ValidateOpen", isOpen);

        return parameters;
      }
      catch (Exception ex)
      {
        // Any exception becomes a cancel carrying its message.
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
