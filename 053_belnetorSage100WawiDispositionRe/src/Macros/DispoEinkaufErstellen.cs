/*
 * Builds a disposition batch from the macro parameters and reports the number of positions and a
 * session id. Execute collects the batch name, location, due date and two option flags into a
 * ParameterBag. It then runs DispoStapelBuildEngine through Init, Prepare and Execute in that
 * order, and turns any engine errors into an exception. Every failure ends as a cancel carrying
 * the exception message.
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

public class DispoEinkaufErstellen : MacroProcessBase
{
  protected override string Name => nameof (DispoEinkaufErstellen);

  protected override NamedParameters Execute(
    NamedParameters parameters,
    ref bool cancel,
    ref string cancelMessage)
  {
    try
    {
      string dispostapel = ConversionHelper.ToString((object) parameters.TryGetItem("_Dispostapel")?.Value);
      string standort = ConversionHelper.ToString((object) parameters.TryGetItem("_Standort")?.Value);
      DateTime dateTime = ConversionHelper.ToDateTime((object) parameters.TryGetItem("_Termin")?.Value);
      // A blank location becomes "ohne", and a date that DateTimeHelper rejects is replaced by the
      // application date.
      if (string.IsNullOrWhiteSpace(standort))
        standort = "ohne";
      if (!DateTimeHelper.IsValidDate((object) dateTime))
        dateTime = this.Context.ApplicationDate;
      ParameterBag parameterBag = new ParameterBag();
      parameterBag.StringValues["Dispostapel"] = dispostapel;
      parameterBag.StringValues["Standort"] = standort;
      parameterBag.ObjectValues["Termin"] = (object) dateTime;
      // Both option flags are converted to shorts by ConversionHelper and handed to the engine
      // under the keys GebindeFaktor and MindestBestellMenge.
      parameterBag.ShortValues["GebindeFaktor"] = ConversionHelper.ToInt16((object) parameters.TryGetItem("_GebindeFaktorBeruecksichtigen")?.Value);
      parameterBag.ShortValues["MindestBestellMenge"] = ConversionHelper.ToInt16((object) parameters.TryGetItem("_MindestBestellMengeBeruecksichtigen")?.Value);
      DispoStapelBuildEngine dispoStapelBuildEngine = new DispoStapelBuildEngine();
      dispoStapelBuildEngine.Init(this.Mandant, this.Mandant.Id, this.Context.ApplicationDate, (short) this.Context.ApplicationYear);
      ((BuildEngine) dispoStapelBuildEngine).Prepare(parameterBag);
      ((BuildEngine) dispoStapelBuildEngine).Execute(0);
      // An engine error count above zero is raised as an exception, so the catch reports it as a
      // cancel with the engine's summary after the fixed text.
      if (((BuildEngine) dispoStapelBuildEngine).Errors.NumberOfErrors > 0)
        throw new ApplicationException("Dispostapel erzeugen fehlgeschlagen. " + ((BuildEngine) dispoStapelBuildEngine).Errors.GetDescriptionSummary());
      // The number of positions is the count of DisponierenResults, returned as a string.
      parameters.Add(new NamedParameter("_AnzahlPositionen", ((BuildEngine) dispoStapelBuildEngine).DisponierenResults.Count.ToString(), DataTypeSimple.String));
      // Only the first result's session id is returned; with no results FirstOrDefault yields 0,
      // which goes out as "0".
      int num = ((IEnumerable<int>) ((IEnumerable<belnetor.Disposition.DisponierenResultItem>) ((BuildEngine) dispoStapelBuildEngine).DisponierenResults).Select<belnetor.Disposition.DisponierenResultItem, int>((Func<belnetor.Disposition.DisponierenResultItem, int>) (m => m.SessionId))).FirstOrDefault<int>();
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
