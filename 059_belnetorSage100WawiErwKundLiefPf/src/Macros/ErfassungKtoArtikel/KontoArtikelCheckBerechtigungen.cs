/*
 * Runs as a macro process that checks whether the current user may save a KontoArtikel record,
 * where a record ties an account or account group to an article, article group range or variant.
 * Execute reads every field of the record from the incoming named parameters and builds a
 * KontoArtikelItem for the current Mandant. It fills in the item's Selektivitaet and passes the
 * item to KontoArtikelHelper.ValidateBerechtigungen. A failed check with a non-blank message
 * cancels with that message. Otherwise any message comes back as the "_Warnungen" output parameter
 * and the macro does not cancel.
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
  /// <summary>
  /// The macro is registered under the name returned by Name, and the work happens in Execute;
  /// Prepare has nothing to set up.
  /// </summary>
  public class KontoArtikelCheckBerechtigungen : MacroProcessBase
  {
    protected override String Name
    {
      get
      {
        return "KontoArtikelCheckBerechtigungen";
      }
    }

    protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
    {
      try
      {
        // Parameter auslesen.
        OfficeLineConnectionInfo oli = OfficeLineConnectionInfo.GetConnectionInfo(this.Context);

        // Ressourcen ermitteln
        bool i_istNeuanlage = (parameters.TryGetItem("_IsRecordInsert")?.Value).ToBoolean();

        // Eingabeparameter ermitteln
        int i_iID = (parameters.TryGetItem("ID")?.Value).ToInt32();
        string i_sKtoArt = parameters.TryGetItem("KtoArt")?.Value.FormatUnQuoted();
        string s_landgruppeTmp = parameters.TryGetItem("Landgruppe")?.Value;
        // An absent or empty Landgruppe stays null instead of being converted, so "no country
        // group" stays apart from group 0.
        int? i_iLandgruppe = !string.IsNullOrEmpty(s_landgruppeTmp) ? (int?)s_landgruppeTmp.ToInt32() : null;
        string i_sLand = parameters.TryGetItem("Land")?.Value.FormatUnQuoted();
        string i_sKtoGruppe = parameters.TryGetItem("KtoGruppe")?.Value.FormatUnQuoted();
        string i_sKonto = parameters.TryGetItem("Kto")?.Value.FormatUnQuoted();
        string i_sArtikelgruppeVon = parameters.TryGetItem("ArtikelgruppeVon")?.Value.FormatUnQuoted();
        string i_sArtikelgruppeBis = parameters.TryGetItem("ArtikelgruppeBis")?.Value.FormatUnQuoted();
        string i_sArtikelnummer = parameters.TryGetItem("Artikelnummer")?.Value.FormatUnQuoted();
        string s_auspraegungIdTmp = parameters.TryGetItem("AuspraegungID")?.Value;
        // An empty AuspraegungID becomes null in the same way, so the item can tell "no variant
        // characteristic" from ID 0.
        int? i_iAuspraegungId = !string.IsNullOrEmpty(s_auspraegungIdTmp) ? (int?)s_auspraegungIdTmp.ToInt32() : null;
        string i_sArtikelVariante = parameters.TryGetItem("ArtikelVariante")?.Value.FormatUnQuoted();
        short i_iModus = (parameters.TryGetItem("Modus")?.Value).ToInt16();
        string s_unbefristetTmp = parameters.TryGetItem("Unbefristet")?.Value;
        // Unbefristet is nullable only while it is read; the item later gets GetValueOrDefault(),
        // so a missing value counts as false.
        bool? i_bUnbefristet = !string.IsNullOrEmpty(s_unbefristetTmp) ? (bool?)s_unbefristetTmp.ToBoolean() : default(bool?);
        DateTime? i_dDatumVon = (parameters.TryGetItem("DatumVon")?.Value).ToDateTime();
        // If the converted DatumVon, or DateTime.MinValue when it is null, fails IsValidDateTime,
        // the date is cleared, so the item holds either a valid date or null.
        if (!i_dDatumVon.GetValueOrDefault().IsValidDateTime()) { i_dDatumVon = default(DateTime?); }
        DateTime? i_dDatumBis = (parameters.TryGetItem("DatumBis")?.Value).ToDateTime();
        if (!i_dDatumBis.GetValueOrDefault().IsValidDateTime()) { i_dDatumBis = default(DateTime?); }
        bool i_bAktiv = (parameters.TryGetItem("Aktiv")?.Value).ToBoolean();
        string i_sKommentar = parameters.TryGetItem("Kommentar")?.Value.FormatUnQuoted();
        decimal i_dLiefermengeMaximal = (parameters.TryGetItem("LiefermengeMaximal")?.Value).ToDecimal();
        string i_sMeldungEmailAdresse = parameters.TryGetItem("MeldungEmailAdresse")?.Value.FormatUnQuoted();
        // The value is read as Int32 and narrowed to Int16 before the enum cast, so "2" becomes
        // the mode with numeric value 2.
        Konstanten.KontoArtikelMeldungModes i_iMeldungModus = (Konstanten.KontoArtikelMeldungModes)(Int16)((parameters.TryGetItem("MeldungModus")?.Value).ToInt32());
        string i_sRegistriernummer = parameters.TryGetItem("Registriernummer")?.Value.FormatUnQuoted();

        // Arbeitsvariablen deklarieren
        String s_warnungen = String.Empty;
        String s_meldungen = String.Empty;

        // Daten des Kunden anhand der Eingabeparameter zusammenstellen
        KontoArtikelItem kontoArtikelItemContainer = new KontoArtikelItem()
        {
          Id = i_iID,
          Mandant = this.Mandant.Id,
          KtoArt = i_sKtoArt,
          Landgruppe = i_iLandgruppe,
          Land = i_sLand,
          KtoGruppe = i_sKtoGruppe,
          Kto = i_sKonto,
          ArtikelgruppeVon = i_sArtikelgruppeVon,
          ArtikelgruppeBis = i_sArtikelgruppeBis,
          Artikelnummer = i_sArtikelnummer,
          AuspraegungId = i_iAuspraegungId,
		      ArtikelVariante = i_sArtikelVariante,
          Modus = i_iModus,
          DatumVon = i_dDatumVon,
          DatumBis = i_dDatumBis,
          Unbefristet = i_bUnbefristet.GetValueOrDefault(),
          Aktiv = i_bAktiv,
          Kommentar = i_sKommentar,
          LiefermengeMaximal = i_dLiefermengeMaximal,
          MeldungEmailAdresse = i_sMeldungEmailAdresse,
          MeldungModus = i_iMeldungModus,
          Registriernummer = i_sRegistriernummer
        };
        // Selektivitaet is computed on the filled item, so it must run after every field above is
        // set; moving it before the initializer would compute it from an empty item.
        kontoArtikelItemContainer.Selektivitaet = kontoArtikelItemContainer.CalculateSelektivitaet();

        // Prüfung der Berechtigungen
        String warningMessage = null;
        // The bool says whether the check passed, and the same out message means an error on false
        // and a warning on true.
        bool b_result = KontoArtikelHelper.ValidateBerechtigungen(this.Mandant, i_istNeuanlage, kontoArtikelItemContainer, out warningMessage);
        
        // Verarbeitung der Execute-Rückmeldung
        if (!b_result)
        {
          // On failure the message becomes the error text, and s_warnungen stays empty, so a
          // cancelled run always returns an empty "_Warnungen".
          s_meldungen = warningMessage;
        }
        else
        {
          // Bei Erfolg? Dann erstmal die möglichen Warnungen abfischen.
          if (!String.IsNullOrEmpty(warningMessage))
          {
            // Only a passed check can fill s_warnungen, so warnings never travel together with an
            // error.
            s_warnungen = warningMessage;
          }
        }

        // Rückgabe RTD-Parameter
        NamedParameters output = new NamedParameters();

        // Fehler?
        if (!String.IsNullOrWhiteSpace(s_meldungen))
        {
          // Evtl. Warnung setzen, damit abgebrochen, aber noch reagiert werden kann
          output.Add(new NamedParameter("_Warnungen", s_warnungen, DataTypeSimple.String));

          // Rückgabe CancelMessage
          cancel = true;
          // Cancelling still returns output with "_Warnungen" rather than the input, so the caller
          // gets a uniform result shape. If the check fails with a null or blank message, this
          // branch is skipped and the macro does not cancel.
          cancelMessage = s_meldungen;
          return output;
        }
        else
        {
          // Keine Fehler? Dann auch nicht abbrechen
          output.Add(new NamedParameter("_Warnungen", s_warnungen, DataTypeSimple.String));
          // No error text means the save may go on, even when ValidateBerechtigungen returned
          // false with an empty message.
          cancel = false;
          // s_meldungen is empty or whitespace here, so the caller sees no cancel text.
          cancelMessage = s_meldungen;
          return output;
        }
      }
      catch (Exception ex)
      {
        // Any exception is logged with the macro name, turned into a cancel with the exception
        // text, and answered with the unchanged input parameters, so "_Warnungen" is absent.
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
