/*
 * Fills the batch-recipient table for one article and batch, so that a report can read the rows
 * for the caller's multi-user connection. Execute reads the article number, a single batch and
 * display options from the parameters. It clears the rows for this connection and Mandant and then
 * fills them again, either once for the given batch or once for each entry of the batch hierarchy
 * when "Kumuliert" is set. It returns a new collection holding "_ConnID" and any warnings, or it
 * cancels with a message.
 */
namespace belnetor.Sage100.Wawi.RENROZO.Chargen.RealTimeData.Macros.Charge
{
    using System;
    using System.Linq;
    using Renlarex.Core.Tools;
    using Renlarex.OfficeLine.Data.Entities.Main.BusinessLayers;
    using Renlarex.OfficeLine.Shared;
    using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
    using Renlarex.Shared.RealTimeData.Common;
    using Renlarex.Shared.RealTimeData.Common.Enumerations;
    using belnetor.RENROZO.Chargen.Wareneinsatz;
    using Renlarex.Core.Data;
    using Sage100.Integration.Data;
    using Renlarex.OfficeLine.Data.Entities.Main.Enums;
    using belnetor.RENROZO.Chargen;
    using belnetor.Sage100.Wawi.RENROZO.Chargen.Properties;

    public class PrepareChargenEmpfaenger : MacroProcessBase
    {
        #region Properties

        protected override string Name => "PrepareChargenEmpfaenger";

        #endregion Properties

        #region Methods

        protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            Integration.Logging.TraceLog.LogVerbose($"MacroProcess.Execute '{Name}'");

            var result = new NamedParameters();
            try
            {
               cancel = false;
               cancelMessage = string.Empty;

               // Knoten in der Reihenfolge, wie sie im ChargenHierarchie-AddIn nach dem Doppelklick unter Herkunft erscheinen: Artikelnummer, Charge-Von, Charge-Bis, extra Parameter bezüglich der Anzeige: AuspraegungID, KumuliertMit, MitWEs, MitPpsRueckmeldungen ?
               string artikelnummer = parameters.TryGetItem("Artikelnummer")?.Value?.FormatUnQuoted();
               string chargenVon = parameters.TryGetItem("ChargeVon")?.Value?.FormatUnQuoted();
               string chargenBis = parameters.TryGetItem("ChargeBis")?.Value?.FormatUnQuoted();
               // AuspraegungID and MaxLevel stay 0 when they are absent or blank; other text goes
               // through ToInt32 or ToInt16, and an exception thrown there lands in the catch and
               // cancels the call.
               string pAuspraegungID = ConversionHelper.ToString(parameters.TryGetItem("AuspraegungID")?.Value);
               int auspraegungID = 0;
               if (!string.IsNullOrWhiteSpace(pAuspraegungID))
                  auspraegungID = pAuspraegungID.ToInt32();

               // Missing flags give a null value to ToBoolean; the result decides which data
               // FillChargenOut includes.
               var mitWareneinsatz = (parameters.TryGetItem("MitWareneinsatz")?.Value).ToBoolean();
               var mitPpsRueckmeldungen = (parameters.TryGetItem("MitPpsRueckmeldungen")?.Value).ToBoolean();
               var kumuliert = (parameters.TryGetItem("Kumuliert")?.Value).ToBoolean();

               short level = 0;
               var LevelAsString = ConversionHelper.ToString(parameters.TryGetItem("MaxLevel")?.Value);
               if (!string.IsNullOrWhiteSpace(LevelAsString))
                  level = LevelAsString.ToInt16();

               int connId = 0;
               var ConnASString = ConversionHelper.ToString(parameters.TryGetItem("ConnID")?.Value);

               // errors
               var errors = new ApplicationStateInfo();


               // Only a single batch is supported: both bounds must match while ignoring case, so
               // "c01" with "C01" passes and "C01" with "C02" throws and cancels the call; two
               // absent bounds also count as equal.
               if (false == string.Equals(chargenVon, chargenBis, StringComparison.InvariantCultureIgnoreCase))
                   throw new NotSupportedException("Abweichende 'ChargeBis' ist derzeit nicht unterstützt.");

               // ermittle die ConnectionID (ist für den MultiUser)
               if (0 == connId)
                  connId = Mandant.MultiUserServiceMain.ConnectionId;

               if (kumuliert)
               { // erzeuge den Report Chargenhierarchie.Neu und nutze diese Liste für das befüllen der Tabelle ChrgenEmpfänger
                  // Builds the hierarchy key from article, variant and batch, e.g. "4711::0::C01".
                  var key = $"{artikelnummer}::{auspraegungID}::{chargenVon}";

                  // The hierarchy is read on the Mandant's open connection and transaction, so the
                  // clear and fill calls below run in the same transaction. Every hierarchy entry
                  // then adds rows for its own WE article, variant and batch, after the old rows
                  // have been cleared once.
                  var hierarchie = WareneinsatzChargenData.GetHierarchieOut(Mandant.MainDevice.RealConnection(),
                                                                            Mandant.MainDevice.RealTransaction(),
                                                                            Mandant.Id,
                                                                            key,
                                                                            0);
                  // lösche die Zeilen für den Artikel, die OP-Nr nebst aller abhängigen Zeilen vorher in der Liste der Chargenempfänger
                  ChargenEmpfaengerData.ClearChargenNachweis(Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(),
                                                             connId, Mandant.Id);
                  // erweitere jetzt die Liste um die Ergebnisse des Reports Chargenhierarchie.Neu
                  foreach (var item in hierarchie)
                  {
                     // erzeuge den Mandantenspezifischen Report
                     ChargenEmpfaengerData.FillChargenOut(Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(),
                                                          connId, Mandant.Id,
                                                          item.WEArtikelnummer, item.WEAuspraegungID, item.WECharge,
                                                          mitPpsRueckmeldungen, mitWareneinsatz, level, false);
                  }
               }
               else
               {
                  // erzeuge den Mandantenspezifischen Report
                  ChargenEmpfaengerData.ClearChargenNachweis(Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(),
                                                             connId, Mandant.Id);

                  // Without accumulation the rows come straight from the requested article,
                  // variant and batch.
                  ChargenEmpfaengerData.FillChargenOut(Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(),
                                                       connId, Mandant.Id,
                                                       artikelnummer, auspraegungID, chargenVon,
                                                       mitPpsRueckmeldungen, mitWareneinsatz, level, false);
               }

               // On errors, result goes back without "_ConnID", and cancel passes the summary to
               // the caller so that it stops the run.
               if (0 < errors.NumberOfErrors)
               {
                  var errorsTmp = new ApplicationStateInfo();
                  errors.Errors.ForEach(p => errorsTmp.Add(p));
                  string action = Resources.ActionDatenAufbereiten;
                  string allInfo = action + ": " + errorsTmp.GetDescriptionSummary();
                  // The summary text is built before this Clear, so clearing the copy does not
                  // affect allInfo.
                  errorsTmp.Clear();

                  Integration.Logging.TraceLog.LogError(allInfo);
                  // übergebe die Fehlermeldung an den Caller (NVPrint2) und brich den Vorgang dort ab
                  cancel = true;
                  cancelMessage = allInfo;
                  return result;
               }

               // Entries that are not errors do not cancel the call; they are logged as a warning
               // and returned as "_Warnungen".
               if (errors.Any())
               { // Meldungen loggen
                  var action = Resources.ActionDatenAufbereiten;
                  var allInfo = action + ": " + errors.GetDescriptionSummary();
                  Integration.Logging.TraceLog.LogWarning(allInfo);

                  var p = new NamedParameter("_Warnungen", allInfo, DataTypeSimple.String);
                  result.Add(p);
               }

               result.Add(new NamedParameter("_ConnID", connId.ToString(), DataTypeSimple.Integer));

               return result;
            }
            catch (Exception ex)
            {
               // Any exception cancels the call with its message, and result may hold no entries
               // at that point.
               Integration.Logging.TraceLog.LogException(ex);
               cancel = true;
               cancelMessage = ex.Message;
               return result;
            }
        }

        protected override void Prepare()
        {
        }

        #endregion Methods
    }
}
