/*
 * Creates framework contract purchase documents through RahmenvertragBuildEngine after a licence
 * check, and returns the number of results and a session id. The document date and year handed to
 * the engine both come from the application context. Licence failures and engine errors are thrown
 * and end as a cancel carrying the message.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.Shared.RealTimeData.Common;
using Renlarex.Shared.RealTimeData.Common.Enumerations;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Shared;

namespace belnetor.Sage100.Wawi.Disposition.RealTimeData.Macros;

public class RahmvertragEinkaufErstellen : MacroProcessBase
{
  protected override string Name => nameof (RahmvertragEinkaufErstellen);

  protected override NamedParameters Execute(
    NamedParameters parameters,
    ref bool cancel,
    ref string cancelMessage)
  {
    try
    {
      ApplicationStateInfo license = new ApplicationStateInfo();
      // Here the licence is checked before any parameters are built. Its collected messages are
      // used as the error text when present, otherwise a fixed message.
      if (!Helpers.SecurityHelper.LicenseValid(this.Mandant, DispoKonstanten.Security.SecurityApps.Rahmenvertrag, true, license))
      {
        if (((IEnumerable<ApplicationStateInfoItem>) license).Any<ApplicationStateInfoItem>())
          throw new ApplicationException(license.GetDescriptionSummary());
        throw new ApplicationException("Lizenzprüfung fehlgeschlagen.");
      }
      ParameterBag parameterBag = new ParameterBag();
      // The date goes into the bag as a string converted by ConversionHelper, while Init receives
      // the same date as a DateTime.
      parameterBag.StringValues["Belegdatum"] = ConversionHelper.ToString((object) this.Context.ApplicationDate, true);
      parameterBag.ShortValues["Belegjahr"] = ConversionHelper.ToInt16((object) this.Context.ApplicationYear);
      RahmenvertragBuildEngine rahmenvertragBuildEngine = new RahmenvertragBuildEngine();
      rahmenvertragBuildEngine.Init(this.Mandant, this.Mandant.Id, this.Context.ApplicationDate, (short) this.Context.ApplicationYear);
      ((BuildEngine) rahmenvertragBuildEngine).Prepare(parameterBag);
      ((BuildEngine) rahmenvertragBuildEngine).Execute(0);
      // A positive engine error count is rethrown with the engine's summary appended.
      if (((BuildEngine) rahmenvertragBuildEngine).Errors.NumberOfErrors > 0)
        throw new ApplicationException("Rahmenvertrag erzeugen fehlgeschlagen. " + ((BuildEngine) rahmenvertragBuildEngine).Errors.GetDescriptionSummary());
      parameters.Add(new NamedParameter("_AnzahlBelege", ((BuildEngine) rahmenvertragBuildEngine).DisponierenResults.Count.ToString(), DataTypeSimple.String));
      // Only the first result's session id is returned, and it is 0 when the engine produced no
      // results.
      int num = ((IEnumerable<int>) ((IEnumerable<belnetor.Disposition.DisponierenResultItem>) ((BuildEngine) rahmenvertragBuildEngine).DisponierenResults).Select<belnetor.Disposition.DisponierenResultItem, int>((Func<belnetor.Disposition.DisponierenResultItem, int>) (m => m.SessionId))).FirstOrDefault<int>();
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
