using System;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.OfficeLine.Data;
using Renlarex.Shared.RealTimeData.Common;
using Renlarex.Core.Tools;
using belnetor.Sage100.Integration.Logging;

namespace belnetor.Sage100.Wawi.Kundenhierarchie.RealTimeData.Macros
{
    /// <summary>
    /// Macro to update Kundenhierarchie data (Kunde, Kontor, Zentrale, Zentrale (intern)) in Belege and Adressen.
    /// </summary>
    public class AdressenBelegeUpdate : MacroProcessBase
    {
        /// <summary>
        /// Name of macro.
        /// </summary>
        protected override string Name => "AdressenBelegeUpdate";

        /// <summary>
        /// Update updaten data from Kundenhierarchie in Belege and Adressen.
        /// </summary>
        /// <param name="parameters">Required named parameters are: pUebertragungAuf (Adressen und Belege, Adressen, Belege), pKundengruppe (optional).</param>
        /// <param name="cancel">Set to true if you want to cancel the execution.</param>
        /// <param name="cancelMessage">Success message or error message, if cancel is set to true.</param>
        /// <returns>Named Parameters.</returns>
        protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            try
            {
                // Used named parameters
                string paramUebertragungAuf = ConversionHelper.ToString(parameters.TryGetItem("pUebertragungAuf").Value);
                // An empty or missing group is kept as an empty string; the WHERE clause compares
                // against ISNULL(k.Gruppe, ''), so it then selects accounts with no group.
                string kundengruppe = ConversionHelper.ToString(parameters.TryGetItem("pKundengruppe").Value);
                string kunde = ConversionHelper.ToString(parameters.TryGetItem("pKunde").Value);
                string kontor = ConversionHelper.ToString(parameters.TryGetItem("pKontor").Value);
                string zentrale = ConversionHelper.ToString(parameters.TryGetItem("pZentrale").Value);
                string zentraleInt = ConversionHelper.ToString(parameters.TryGetItem("pZentraleInt").Value);
                // The date bounds are read without conversion; they are only parsed to DateTime
                // further down when not blank.
                string datumVon = parameters.TryGetItem("pDatumVon").Value;
                string datumBis = parameters.TryGetItem("pDatumBis").Value;
                // Amount of updated Belege
                int belegCount = 0;
                // Amount of updated Adressen
                int adressenCount = 0;

                // Stays null when only addresses are updated.
                string updateText = null;
                // Check whether "Adressen und Belege" or "Adressen" or "Belege"
                bool sqlStatementUpdateBelege = false;
                bool sqlStatementUpdateAdressen = false;
                // Any other value of pUebertragungAuf leaves both flags false, so nothing is
                // updated and the result reports 0 Belege, 0 Adressen.
                if (paramUebertragungAuf == "Adressen und Belege")
                {
                    sqlStatementUpdateBelege = true;
                    sqlStatementUpdateAdressen = true;
                }
                else if (paramUebertragungAuf == "Adressen")
                {
                    sqlStatementUpdateAdressen = true;
                }
                else if (paramUebertragungAuf == "Belege")
                {
                    sqlStatementUpdateBelege = true;
                }

                // Only non-blank fields go into the SET list, so a blank parameter leaves that
                // column unchanged rather than clearing it. With only pKunde and pZentrale set
                // this gives " USER_Kunde = 'A',  USER_Zentrale = 'B'".
                string updateUSERValues = "";
                if (!string.IsNullOrWhiteSpace(kunde))
                {
                    updateUSERValues += " USER_Kunde = " + SqlStrings.ToSqlString(kunde);
                }
                if (!string.IsNullOrWhiteSpace(kontor))
                {
                    updateUSERValues += (updateUSERValues.Length > 0 ? ", " : "") + " USER_Kontor = " + SqlStrings.ToSqlString(kontor); 
                }
                if (!string.IsNullOrWhiteSpace(zentrale))
                {
                    updateUSERValues += (updateUSERValues.Length > 0 ? ", " : "") + " USER_Zentrale = " + SqlStrings.ToSqlString(zentrale);
                }
                if (!string.IsNullOrWhiteSpace(zentraleInt))
                {
                    updateUSERValues += (updateUSERValues.Length > 0 ? ", " : "") + " USER_intZentrale = " + SqlStrings.ToSqlString(zentraleInt);
                }

                // Checked before any statement runs, because an empty SET list would produce
                // invalid SQL.
                if (string.IsNullOrWhiteSpace(updateUSERValues)) throw new OfficeLineException("Keine Felder zum Aktualisieren ausgewählt.");

                // Documents are matched to customer accounts through A0Empfaenger, while addresses
                // below are matched through the account's Adresse. The date bounds, both
                // inclusive, limit only documents.
                if (sqlStatementUpdateBelege == true)
                {
                    // Build Update-Statement for Belege
                    updateText = "UPDATE b SET " + updateUSERValues +
                                 " FROM KHKVKBelege b with (readuncommitted) " +
                                 " INNER JOIN ELBELORKontokorrent k with (readuncommitted) ON b.Mandant = k.Mandant AND b.A0Empfaenger = k.Kto" +
                                 string.Format(" WHERE k.Mandant = {0} AND ISNULL(k.Gruppe, '') = {1}", Mandant.Id, SqlStrings.ToSqlString(kundengruppe));

                    // If necessary: from date
                    if (!string.IsNullOrWhiteSpace(datumVon))
                        updateText += " AND b.Belegdatum >= " + SqlStrings.ToSqlString(ConversionHelper.ToDateTime(datumVon));
                    // If necessary: to date
                    if (!string.IsNullOrWhiteSpace(datumBis))
                        updateText += " AND b.Belegdatum <= " + SqlStrings.ToSqlString(ConversionHelper.ToDateTime(datumBis));

                    // Log
                    TraceLog.LogVerbose(updateText);

                    // Execute updating data
                    belegCount = Mandant.MainDevice.GenericConnection.ExecuteNonQuery(updateText);
                }

                // Update Adressen
                if (sqlStatementUpdateAdressen == true)
                {
                    // Build Update-Statement for Adressen
                    string updateTextAdr = "UPDATE a SET " + updateUSERValues + 
                                           "  FROM ELBELORAdressen a with (readuncommitted) " +
                                           " INNER JOIN ELBELORKontokorrent k with (readuncommitted) ON a.Mandant = k.Mandant AND a.Adresse = k.Adresse" +
                                           string.Format(" WHERE k.Mandant = {0} AND ISNULL(k.Gruppe, '') = {1}", Mandant.Id, SqlStrings.ToSqlString(kundengruppe));

                    // Log
                    TraceLog.LogVerbose(updateTextAdr);

                    // Execute updating data
                    adressenCount = Mandant.MainDevice.GenericConnection.ExecuteNonQuery(updateTextAdr);
                }

                // No cancel, macro has finished successfully
                cancel = false;
                // Success message
                cancelMessage = $"{belegCount} Belege, {adressenCount} Adressen wurden aktualisiert.";
                // The counts are the affected-row counts of each statement; a skipped statement
                // stays 0.
                return parameters;
            }
            catch (Exception x)
            {
                // Cancel on error
                cancel = true;
                // Error message
                cancelMessage = x.Message;
                // Every failure, including the "no fields" check, is returned as a cancel with the
                // exception text instead of being thrown.
                return parameters;
            }
        }

        /// <summary>
        /// Not used.
        /// </summary>
        protected override void Prepare()
        {
        }
    }
}
