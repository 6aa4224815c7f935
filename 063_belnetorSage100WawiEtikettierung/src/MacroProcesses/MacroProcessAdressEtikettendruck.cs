/*
 * Macro process whose only handled case checks an address range. When _Methode is Validation and
 * _Class is Adresse, it compares AdresseVon with AdresseBis after uppercasing both, and cancels
 * with a logged message when the lower bound sorts after the upper one. Any other method or class
 * falls through without touching cancel. Exceptions inside the try become a cancel with their
 * message.
 */
using System;
using Renlarex.OfficeLine.Engine;
using Renlarex.Shared.RealTimeData.Common;
using Renlarex.OfficeLine.Shared.RealTimeData;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.Shared.RealTimeData.Common.Enumerations;
using Renlarex.Core.Data;
using Renlarex.Core.Tools;

using belnetor.Sage100.Integration.Logging;

namespace belnetor.Sage100.Wawi.Etikettierung.RealTimeData.MacroProcesses
{
  public class MacroProcessAdressEtikettendruck : MacroProcessBase
  {
    protected override string Name
    {
      get { return "MacroProcessAdressEtikettendruck"; }
    }

    protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
    {
      string methodName = ConversionHelper.ToString(parameters.TryGetItem("_Methode").Value);
      string className = ConversionHelper.ToString(parameters.TryGetItem("_Class").Value);
      TraceLog.LogVerbose("CALL " + this.Name + " Execute::_Method:=" + methodName);
      try
      {
        switch (methodName)
        {
          case "Validation":
            switch (className)
            {
              case "Adresse":
                // string.Compare uses the current culture on the uppercased values, e.g. Von
                // "mueller" and Bis "Meier" become MUELLER and MEIER; MUELLER sorts after MEIER,
                // so the range is rejected.
                string adresseVon = ConversionHelper.ToString(parameters.TryGetItem("AdresseVon").Value);
                string adresseBis = ConversionHelper.ToString(parameters.TryGetItem("AdresseBis").Value);

                // Vergleich unabhängig von Groß- und Kleinschreibung
                if (string.Compare(adresseVon.ToUpper(), adresseBis.ToUpper()) > 0)
                {
                  cancel = true;
                  cancelMessage = "Der Wert " + adresseVon + " der Eigenschaft Adresse ist nicht kleiner gleich dem Vergleichswert " + adresseBis;
                  TraceLog.LogError(cancelMessage);
                }
                else if (string.Compare(adresseVon.ToUpper(), adresseBis.ToUpper()) < 0)
                {
                  // Equal bounds count as valid, so a range of a single address passes; both
                  // passing branches clear cancel and the message.
                  cancel = false;
                  cancelMessage = "";
                }
                else if (string.Compare(adresseVon.ToUpper(), adresseBis.ToUpper()) == 0)
                {
                  cancel = false;
                  cancelMessage = "";
                }
                break;
              default:
                break;
            }
            break;
          default:
            break;
        }
        return parameters;
      }
      catch (Exception ex)
      {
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
