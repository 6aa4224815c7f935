/*
 * Creates purchase documents through BestellungBuildEngine and returns how many results it
 * produced plus a session id. The document mark and form are taken from the parameters, with
 * fallbacks. A licence check must pass before the engine is created, and the engine then runs
 * Init, Prepare and Execute in that order. Licence failures and engine errors are both thrown and
 * end in a cancel carrying the message.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.Shared.RealTimeData.Common;
using Renlarex.Shared.RealTimeData.Common.Enumerations;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.OfficeLine.Shared;
using Renlarex.Core.Tools;

namespace belnetor.Sage100.Wawi.Disposition.RealTimeData.Macros;

public class EinkaufsbelegErstellen : MacroProcessBase
{
  protected override string Name => nameof (EinkaufsbelegErstellen);

  protected override NamedParameters Execute(
    NamedParameters parameters,
    ref bool cancel,
    ref string cancelMessage)
  {
    try
    {
      ParameterBag parameterBag = new ParameterBag();
      if (parameters.Any<NamedParameter>((Func<NamedParameter, bool>) (p => p.Name == "_Belegkennzeichen")))
        parameterBag.StringValues["Belegkennzeichen"] = ConversionHelper.ToString((object) parameters.TryGetItem("_Belegkennzeichen")?.Value);
      // A blank document mark falls back to EBB, and the same rule below gives the form the
      // default Einkauf.
      if (string.IsNullOrWhiteSpace(parameterBag.StringValues["Belegkennzeichen"]))
        parameterBag.StringValues["Belegkennzeichen"] = "EBB";
      if (parameters.Any<NamedParameter>((Func<NamedParameter, bool>) (p => p.Name == "_Formular")))
        parameterBag.StringValues["Formular"] = ConversionHelper.ToString((object) parameters.TryGetItem("_Formular")?.Value);
      if (string.IsNullOrWhiteSpace(parameterBag.StringValues["Formular"]))
        parameterBag.StringValues["Formular"] = "Einkauf";
      ApplicationStateInfo license = new ApplicationStateInfo();
      // The licence check fills the info object. When it holds messages, their summary becomes the
      // error text; otherwise a fixed text is used, so a failed check always ends with a reason.
      if (!Helpers.SecurityHelper.LicenseValid(this.Mandant, DispoKonstanten.Security.SecurityApps.Einkaufsbeleg, true, license))
      {
        if (((IEnumerable<ApplicationStateInfoItem>) license).Any<ApplicationStateInfoItem>())
          throw new ApplicationException(license.GetDescriptionSummary());
        throw new ApplicationException("Lizenzprüfung fehlgeschlagen.");
      }
      BestellungBuildEngine bestellungBuildEngine = new BestellungBuildEngine();
      bestellungBuildEngine.Init(this.Mandant, this.Mandant.Id, this.Context.ApplicationDate, (short) this.Context.ApplicationYear);
      ((BuildEngine) bestellungBuildEngine).Prepare(parameterBag);
      ((BuildEngine) bestellungBuildEngine).Execute(0);
      // A positive error count from the engine is rethrown with its summary, so the caller sees it
      // as a cancel.
      if (((BuildEngine) bestellungBuildEngine).Errors.NumberOfErrors > 0)
        throw new ApplicationException("Bestellung erzeugen fehlgeschlagen. " + ((BuildEngine) bestellungBuildEngine).Errors.GetDescriptionSummary());
      // The returned document count is the number of DisponierenResults, as a string.
      parameters.Add(new NamedParameter("_AnzahlBelege", ((BuildEngine) bestellungBuildEngine).DisponierenResults.Count.ToString(), DataTypeSimple.String));
      // Only the first result's session id is returned; when there are no results it is 0.
      int num = ((IEnumerable<int>) ((IEnumerable<belnetor.Disposition.DisponierenResultItem>) ((BuildEngine) bestellungBuildEngine).DisponierenResults).Select<belnetor.Disposition.DisponierenResultItem, int>((Func<belnetor.Disposition.DisponierenResultItem, int>) (m => m.SessionId))).FirstOrDefault<int>();
      parameters.Add(new NamedParameter("_SessionId", num.ToString(), DataTypeSimple.String));
      cancel = false;
      cancelMessage = string.Empty;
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
