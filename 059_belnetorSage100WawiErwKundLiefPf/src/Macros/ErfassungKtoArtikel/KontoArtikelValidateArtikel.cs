/*
 * Runs as a macro process that checks the article data of a KontoArtikel entry. Execute reads the
 * article number and the article group range from the parameters and hands them to
 * StammdatenHelper.ValidateArtikelInformation for the current Mandant. Any non-empty message it
 * returns cancels the macro and becomes the cancel text.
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
  public class KontoArtikelValidateArtikel : MacroProcessBase
  {
    protected override String Name
    {
      get
      {
        return "KontoArtikelValidateArtikel";
      }
    }

    protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
    {
      try
      {
        // Parameter auslesen.
        OfficeLineConnectionInfo oli = OfficeLineConnectionInfo.GetConnectionInfo(this.Context);

        // Eingabeparameter ermitteln
        string i_sArtikelgruppeVon = parameters.TryGetItem("ArtikelgruppeVon")?.Value.FormatUnQuoted();
        string i_sArtikelgruppeBis = parameters.TryGetItem("ArtikelgruppeBis")?.Value.FormatUnQuoted();
        // The article number and the group range are passed together, so the helper decides how a
        // single article relates to a range.
        string i_sArtikelnummer = parameters.TryGetItem("Artikelnummer")?.Value.FormatUnQuoted();

        // Prüfung der Informationen des Artikels/der Artikelgruppe
        StammdatenHelper.ValidateArtikelInformation(this.Mandant, i_sArtikelnummer, i_sArtikelgruppeVon, i_sArtikelgruppeBis, out String message);

        // Komplette Rückmeldung
        cancel = !String.IsNullOrEmpty(message);
        // Cancelling depends only on the message: null or "" lets the entry pass, and any text,
        // even whitespace, cancels it.
        cancelMessage = message;
        // The incoming parameters are returned as they are, so this macro reports only through
        // cancel and cancelMessage.
        return parameters;
      }
      catch (Exception ex)
      {
        // An exception cancels with its own message after logging, so a failed lookup blocks the
        // entry just as an invalid article does.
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
