/*
 * Runs as a macro process that checks the country data of a KontoArtikel entry. Execute reads the
 * country and the optional country group from the parameters and passes them to
 * StammdatenHelper.ValidateLandInformation for the current Mandant. The macro cancels exactly when
 * that call returns a non-empty message.
 */
using belnetor.Sage100.Wawi.ErwKundLiefPflege.Entities;
using belnetor.Sage100.Wawi.ErwKundLiefPflege.Helper;
using belnetor.Sage100.Wawi.ErwKundLiefPflege.Properties;
using Renlarex.Core.Data;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Data.Controller;
using Renlarex.OfficeLine.Data.Entities;
using Renlarex.OfficeLine.Data.Entities.Persistence;
using Renlarex.OfficeLine.Data.Entities.Persistence.DataGroup.Stamm;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.Shared.RealTimeData.Common;
using Renlarex.Shared.RealTimeData.Common.Enumerations;
using System;
using System.Collections.Generic;
using belnetor.Sage100.Integration.Logging;
using Renlarex.OfficeLine.ControlCenter.Shared;
using Renlarex.OfficeLine.Wawi.BelegEngine;

namespace belnetor.Sage100.Wawi.ErwKundLiefPflege.RealTimeData.Macros.ErfassungKtoArtikel
{
  public class KontoArtikelValidateLand : MacroProcessBase
  {
    protected override String Name
    {
      get
      {
        return "KontoArtikelValidateLand";
      }
    }

    protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
    {
      try
      {
        // Parameter auslesen.
        OfficeLineConnectionInfo oli = OfficeLineConnectionInfo.GetConnectionInfo(this.Context);

        // Eingabeparameter ermitteln
        string s_landgruppeTmp = parameters.TryGetItem("Landgruppe")?.Value;
        // A missing or empty Landgruppe is null here, but it is passed on as GetValueOrDefault(),
        // so it reaches the helper as 0, just like an explicit "0".
        int? i_iLandgruppe = !string.IsNullOrEmpty(s_landgruppeTmp) ? (int?)s_landgruppeTmp.ToInt32() : null;
        // Land is read unquoted and may be null when the parameter is absent.
        string i_sLand = parameters.TryGetItem("Land")?.Value.FormatUnQuoted();

        // Prüfung der Informationen des Landes/der Landgruppe
        StammdatenHelper.ValidateLandInformation(this.Mandant, i_sLand, i_iLandgruppe.GetValueOrDefault(), out String message);

        // Komplette Rückmeldung
        cancel = !String.IsNullOrEmpty(message);
        // A null or empty message means valid, and any text cancels with that message.
        cancelMessage = message;
        // The input parameters come back unchanged, as in the other validation macros.
        return parameters;
      }
      catch (Exception ex)
      {
        // An exception is logged with the macro name and ends in a cancel carrying the exception
        // message.
        TraceLog.Logger.Error("Macroprocess '" + this.Name + "': " + ex.Message);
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
}
