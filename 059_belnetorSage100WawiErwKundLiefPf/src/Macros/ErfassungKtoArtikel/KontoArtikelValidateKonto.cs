/*
 * Runs as a macro process that checks the account data of a KontoArtikel entry. Execute reads the
 * account and the account group from the parameters and passes both to
 * StammdatenHelper.ValidateKontoInformation for the current Mandant. The macro cancels exactly
 * when that call returns a non-empty message.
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
using belnetor.Sage100.Integration.Logging;
using Renlarex.OfficeLine.ControlCenter.Shared;
using Renlarex.OfficeLine.Wawi.BelegEngine;

namespace belnetor.Sage100.Wawi.ErwKundLiefPflege.RealTimeData.Macros.ErfassungKtoArtikel
{
  public class KontoArtikelValidateKonto : MacroProcessBase
  {
    protected override String Name
    {
      get
      {
        return "KontoArtikelValidateKonto";
      }
    }

    protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
    {
      try
      {
        // Parameter auslesen.
        OfficeLineConnectionInfo oli = OfficeLineConnectionInfo.GetConnectionInfo(this.Context);

        // Eingabeparameter ermitteln
        string i_sKtoGruppe = parameters.TryGetItem("KtoGruppe")?.Value.FormatUnQuoted();
        // The account is passed before the account group in the helper call, which is the reverse
        // of the order they are read in here.
        string i_sKonto = parameters.TryGetItem("Kto")?.Value.FormatUnQuoted();

        // Prüfung der Informationen des Kontos/der Kontogruppe
        StammdatenHelper.ValidateKontoInformation(this.Mandant, i_sKonto, i_sKtoGruppe, out String message);

        // Komplette Rückmeldung
        cancel = !String.IsNullOrEmpty(message);
        // A null or empty message lets the entry pass, and any other text cancels it and is shown
        // unchanged.
        cancelMessage = message;
        // No output values are added, and the caller gets back the same parameters it sent.
        return parameters;
      }
      catch (Exception ex)
      {
        // Exceptions are logged and turned into a cancel with the exception text, so an error
        // never lets the entry pass unchecked.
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
