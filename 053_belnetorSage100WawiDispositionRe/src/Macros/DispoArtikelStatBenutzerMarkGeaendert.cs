/*
 * Marks or unmarks a disposition user's article statistic rows as changed, based on the macro
 * parameters, and keeps that user's header row and totals in step. Execute reads the method name,
 * the user and the area. It then takes either one record id or a list of selected ids and passes
 * each id to DispoArtikelStatBenutzerHelper.DoGeaendert. On a set request with an area, it also
 * recalculates and saves the statistic rows through DispoCalculator. When a user is known but
 * there is no selection and no non-zero record id, the user's header row is loaded or created,
 * flagged as changed, and its id is returned as _EditMainId. Any exception is logged and turned
 * into a cancel carrying its message.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.Shared.RealTimeData.Common;
using Renlarex.Shared.RealTimeData.Common.Enumerations;
using belnetor.Sage100.Wawi.Disposition.RealTimeData.MakroHelper;
using belnetor.Sage100.Wawi.Disposition.Helpers;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Logging;
using Renlarex.Core.Tools;

namespace belnetor.Sage100.Wawi.Disposition.RealTimeData.Macros;

public class DispoArtikelStatBenutzerMarkGeaendert : MacroProcessBase
{
  /// <summary>
  /// These are the _MethodName values that fix the flag: SetGeandert sets it to true and
  /// ResetGeandert to false. Any other value leaves geaendert null, and the id checks below then
  /// choose the flag instead.
  /// </summary>
  internal const string SetGeandert = "SetGeandert";
  internal const string ResetGeandert = "ResetGeandert";

  protected override string Name => nameof (DispoArtikelStatBenutzerMarkGeaendert);

  protected override NamedParameters Execute(
    NamedParameters parameters,
    ref bool cancel,
    ref string cancelMessage)
  {
    try
    {
      bool? geaendert = new bool?();
      string benutzer = "";
      // This location is only written onto a header row newly created further down, when none
      // exists yet for the user.
      string standort = "ohne";
      NamedParameter methodNameParameter = parameters.TryGetItem("_MethodName");
      // A missing method name throws, and the catch turns that into a cancel with this message.
      if (methodNameParameter == null)
        throw new ArgumentException("Parameter '_MethodName' nicht angegeben.");
      switch (methodNameParameter.Value)
      {
        case SetGeandert:
          geaendert = new bool?(true);
          break;
        case ResetGeandert:
          geaendert = new bool?(false);
          break;
      }
      NamedParameter recordIdParameter = parameters.TryGetItem("_RecordId");
      NamedParameter selectedRecordIdsParameter = parameters.TryGetItem("$Me($IndexSelected).RecordId");
      if (parameters.Any<NamedParameter>((Func<NamedParameter, bool>) (p => p.Name == "_Benutzer")))
        benutzer = ConversionHelper.ToString((object) parameters.TryGetItem("_Benutzer")?.Value);
      string bereich = string.Empty;
      NamedParameter bereichParameter = parameters.TryGetItem("_Bereich");
      if (bereichParameter != null && !string.IsNullOrWhiteSpace(bereichParameter.Value))
      {
        bereich = bereichParameter.Value;
      }
      // The selection list is used only when no single _RecordId came in. If both or neither are
      // present, neither branch runs and only the trailing header-row steps can apply.
      if (selectedRecordIdsParameter != null && recordIdParameter == null)
      {
        for (int index = 0; index < selectedRecordIdsParameter.ValueList.Count; ++index)
        {
          // Each entry is unquoted and parsed as an integer. An entry that does not parse is
          // skipped without error.
          string unQuoted = selectedRecordIdsParameter.ValueList[index].Value?.FormatUnQuoted();
          int result;
          if (int.TryParse(unQuoted, out result))
          {
            // When no _Benutzer was passed, the user is looked up from the first record that
            // parses and then reused for every later record in the selection.
            if (string.IsNullOrEmpty(benutzer))
              benutzer = DispoArtikelStatBenutzerHelper.GetUsername(this.Mandant, result);
            // Without an explicit flag, a positive id is marked changed. A zero or negative id is
            // reset to unchanged, but only when a user is known.
            if (geaendert.HasValue)
              DispoArtikelStatBenutzerHelper.DoGeaendert(this.Mandant, result, benutzer, bereich, geaendert.Value);
            else if (result > 0)
              DispoArtikelStatBenutzerHelper.DoGeaendert(this.Mandant, result, benutzer, bereich, true);
            else if (!string.IsNullOrEmpty(benutzer))
              DispoArtikelStatBenutzerHelper.DoGeaendert(this.Mandant, result, benutzer, bereich, false);
            // On a set request with a non-blank area, the record is recalculated with a zero
            // quantity. Both statistic objects are saved in the mandant's current transaction, but
            // only when the calculator reports the position as supported.
            if (geaendert == true && bereichParameter != null && !string.IsNullOrWhiteSpace(bereich))
            {
              decimal disponierenMenge = 0M;
              belnetor.Disposition.DisArtikelStatistikBenutzer artikelStatistikBenutzer;
              belnetor.Disposition.TDisArtikelStatistikBenutzer statistikBenutzer;
              bool unterstuetztePos = Disposition.Helpers.DispoCalculator.RecalculateDisponieren(this.Mandant, result, bereich, "", 0M, out artikelStatistikBenutzer, out statistikBenutzer, disponierenMenge);
              if (unterstuetztePos)
              {
                belnetor.Disposition.DisArtikelStatistikBenutzerData.Save(this.Mandant.MainDevice.RealConnection(), this.Mandant.MainDevice.RealTransaction(), artikelStatistikBenutzer);
                belnetor.Disposition.TDisArtikelStatistikBenutzerData.Save(this.Mandant.MainDevice.RealConnection(), this.Mandant.MainDevice.RealTransaction(), statistikBenutzer);
              }
            }
          }
        }
      }
      else if (selectedRecordIdsParameter == null && recordIdParameter != null)
      {
        // Unlike the selection loop, here an id of zero or below with no explicit flag changes
        // nothing.
        int result = ConversionHelper.ToInt32((object) recordIdParameter.Value);
        if (string.IsNullOrEmpty(benutzer))
          benutzer = DispoArtikelStatBenutzerHelper.GetUsername(this.Mandant, result);
        if (geaendert.HasValue)
          DispoArtikelStatBenutzerHelper.DoGeaendert(this.Mandant, result, benutzer, bereich, geaendert.Value);
        else if (result > 0)
          DispoArtikelStatBenutzerHelper.DoGeaendert(this.Mandant, result, benutzer, bereich, true);
      }
      // After any set request, the user's totals for the area are refreshed, even when no record
      // was touched.
      if (geaendert == true)
        belnetor.Disposition.TDisArtikelStatistikBenutzerData.UpdateSummenGeaendert(this.Mandant.MainDevice.RealConnection(), this.Mandant.MainDevice.RealTransaction(), this.Mandant.Id, benutzer, bereich);
      // This runs only for a known user with no selection and a record id that is absent or
      // converts to 0, for example _RecordId "0".
      if (!string.IsNullOrEmpty(benutzer) && selectedRecordIdsParameter == null && (recordIdParameter == null || ConversionHelper.ToInt32((object) recordIdParameter.Value) == 0))
      {
        bool modified = false;
        belnetor.Disposition.TDisArtikelStatistikBenutzer artikelStatistikBenutzer = ((IEnumerable<belnetor.Disposition.TDisArtikelStatistikBenutzer>) belnetor.Disposition.TDisArtikelStatistikBenutzerData.Get(this.Mandant.MainDevice.RealConnection(), this.Mandant.MainDevice.RealTransaction(), this.Mandant.Id, benutzer)).FirstOrDefault<belnetor.Disposition.TDisArtikelStatistikBenutzer>();
        // When no header row exists for this mandant and user, a new one is built with the default
        // location and is always saved.
        if (artikelStatistikBenutzer == null)
        {
          artikelStatistikBenutzer = new belnetor.Disposition.TDisArtikelStatistikBenutzer()
          {
            Mandant = new short?(this.Mandant.Id),
            Benutzer = benutzer,
            Standort = standort
          };
          modified = true;
        }
        bool? istGeaendert = artikelStatistikBenutzer.IstGeaendert;
        if (!istGeaendert.GetValueOrDefault())
        {
          artikelStatistikBenutzer.IstGeaendert = new bool?(true);
          modified = true;
        }
        // The row is saved only when it is new or its flag was not already true, so a repeated
        // call does not write it again.
        if (modified)
          belnetor.Disposition.TDisArtikelStatistikBenutzerData.Save(this.Mandant.MainDevice.RealConnection(), this.Mandant.MainDevice.RealTransaction(), artikelStatistikBenutzer);
        // The header row id is added in invariant format under _EditMainId.
        parameters.Add(new NamedParameter("_EditMainId", artikelStatistikBenutzer.ID.ToString((IFormatProvider) CultureInfo.InvariantCulture), DataTypeSimple.String));
        // Afterwards the helper is called with record id 0 and the flag false, the same call the
        // selection loop makes for a non-positive id when no flag was given.
        DispoArtikelStatBenutzerHelper.DoGeaendert(this.Mandant, 0, benutzer, bereich, false);
      }
      cancel = false;
      cancelMessage = string.Empty;
      return parameters;
    }
    catch (Exception ex)
    {
      // The exception is logged before the cancel flag and message are set. The parameters
      // collection is still returned, including anything already added to it.
      TraceLog.LogException(ex);
      cancel = true;
      cancelMessage = ex.Message;
      return parameters;
    }
  }

  protected override void Prepare()
  {
  }
}
