/*
 * Sets or clears the clarification flag (Klaerung) and a memo text on open-item records in
 * ELBELOROpHauptsatz, based on the release status of batches, and formats analysis values for
 * display. SetStatusOffenerPosten flags one financial transaction as soon as any of the given
 * batches matches the configured blocking condition. SetStatusOffenerPostenReverse works the other
 * way: it uses GetBelegChargen to collect every batch on linked documents. Only if all of them
 * meet the release condition does it clear the flag on each open item returned by
 * GetFibuTanForChargen. Every query and update runs through the Mandant's MainDevice connection,
 * so it takes part in the caller's current transaction.
 */
using belnetor.RENROZO.Chargen;
using ChargeData = belnetor.RENROZO.Chargen.ChargeData;
using belnetor.Shared;
using belnetor.Shared.Data;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Logging;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Data.Entities.Main;
using Renlarex.OfficeLine.Engine;
using System;
using System.Collections.Generic;
using System.Data;
using System.Text;

namespace belnetor.Sage100.Wawi.RENROZO.Chargen.Helper
{
    /// <summary>
    /// Stateless helpers; each method gets the client, connection and settings from the Mandant
    /// argument, so callers must pass a Mandant whose MainDevice is open.
    /// </summary>
    public static class BasicFunctions
    {
        /// <summary>Setzt den Klärungsstatus des offenen Postens zu der angegebenen Fibu-Transaktion.
        /// (x:Mandant, y:Tan, z:Memo, w:GESPERRT)</summary>
        /// <remarks>--1742--</remarks>
        public static void SetStatusOffenerPosten(Mandant man, List<string> chargen, int fibuTan, string kto)
        {
            // A null or empty batch list ends the method before any setting is read or any
            // database access happens.
            if (chargen == null || chargen.Count <= 0)
                return;
            try
            {
                //Prüfung auf gesetztes Radiobutton
                ChargenConstants.FreigabeStatusPelriroOpKlaerung setting = (ChargenConstants.FreigabeStatusPelriroOpKlaerung)ConversionHelper.ToInt16(man.PropertyManager.GetValue(250203896));

                // With KeinePruefung configured, the method returns without checking any batch or
                // writing anything.
                if (setting == ChargenConstants.FreigabeStatusPelriroOpKlaerung.KeinePruefung) return;

                KontokorrentItem kkItem = man.MainDevice.Entities.Kontokorrent.GetItem(kto, man.Id);

                // An account that cannot be found ends the method silently instead of throwing.
                if (kkItem == null) return;

                // The check is also enabled per account: unless this user-defined field on the
                // account is true, nothing is written.
                if (!ConversionHelper.ToBoolean(kkItem.UserDefinedFields["USER_CheckFreigabeStatusChFuerStatusOP"].Value)) return;

                // This memo text is appended to the open item's memo. The reverse method removes
                // the same text, so both read it from the same property.
                string memo = ConversionHelper.ToString(man.PropertyManager.GetValue(250203898));

                bool writeMemoAsKlaerung = false;
                //Prüfung
                string[] sep = new[] { "::" };
                foreach (string charg in chargen)
                {
                    // Each entry is expected in the "Artikelnummer::AuspraegungID::Charge" form
                    // that GetBelegChargen builds, e.g. "4711::0::CH01" splits into ["4711", "0",
                    // "CH01"]. Empty segments are dropped, so an entry with an empty part shifts
                    // the indexes.
                    string[] split = charg.Split(sep, StringSplitOptions.RemoveEmptyEntries);

                    // The status is read inside the Mandant's current connection and transaction,
                    // so changes made earlier in that transaction are visible here.
                    FreigabeStatus status = ChargeData.GetFreigabeStatus(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(),
                        man.Id, ConversionHelper.ToString(split[0]), ConversionHelper.ToInt32(split[1]), ConversionHelper.ToString(split[2]));
                    // The flag is overwritten for each batch, not accumulated. A mode value not
                    // listed below leaves it false, so nothing is written.
                    switch (setting)
                    {
                        case ChargenConstants.FreigabeStatusPelriroOpKlaerung.Gesperrt:
                            writeMemoAsKlaerung = status == FreigabeStatus.GESPERRT;
                            break;
                        case ChargenConstants.FreigabeStatusPelriroOpKlaerung.Unbeprobt:
                            writeMemoAsKlaerung = status == FreigabeStatus.BEPROBUNG;
                            break;
                        case ChargenConstants.FreigabeStatusPelriroOpKlaerung.GesperrtUnbeprobt:
                            writeMemoAsKlaerung = status == FreigabeStatus.GESPERRT || status == FreigabeStatus.BEPROBUNG;
                            break;
                        case ChargenConstants.FreigabeStatusPelriroOpKlaerung.GesperrtUnbeprobtSonderfreigabe:
                            // In this mode every status except FREIGEGEBEN qualifies, including
                            // SONDERFREIGABE and any other value.
                            writeMemoAsKlaerung = status != FreigabeStatus.FREIGEGEBEN;
                            break;
                    }
                    if (writeMemoAsKlaerung)
                    {
                        // Stops at the first matching batch, so one match is enough. Example: mode
                        // Gesperrt with statuses [FREIGEGEBEN, GESPERRT] sets the flag on the
                        // second batch and checks no further.
                        break;
                    }
                }

                //In Memo und Klärungsstatus schreiben, wenn bei mindestens einem Beleg die Bedingung erfüllt ist. (Klärungsstatus ist je Fi-Transaktion.)
                if (!writeMemoAsKlaerung) return;

                StringBuilder sb = new StringBuilder();
                // Sets Klaerung to -1 and appends a space plus the memo text. Example: Memo "Info"
                // with memo text "Sperre" becomes "Info Sperre", and a NULL memo becomes "
                // Sperre". Every row of the client with this Tan is affected.
                sb.Append("update ELBELOROpHauptsatz set Klaerung = -1, Memo = CONVERT(varchar(max), ISNULL(Memo, '')) + ' ' + @Memo where Mandant = @Mandant and [Tan] = @FibuTan");
                IGenericCommand command = man.MainDevice.GenericConnection.CreateSqlStringCommand(sb.ToString(), true);
                command.AppendInParameter("Mandant", typeof(Int16), man.Id);
                command.AppendInParameter("FibuTan", typeof(int), fibuTan);
                command.AppendInParameter("Memo", typeof(string), memo);

                command.ExecuteNonQuery();
            }
            catch (Exception ex)
            {
                // The exception is logged and rethrown unchanged, so the caller still sees the
                // original error and can roll back its transaction.
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>Setzt den Klärungsstatus der offenen Posten zu allen Fibu-Transaktionen.
        /// Je Fibu-TAN wird der Klärungsstatus nur entfernt, wenn alle Chargen die Bedingung erfüllen.
        /// (x:Mandant, y:Tan, z:Memo)</summary>
        /// <remarks>--1756--</remarks>
        public static void SetStatusOffenerPostenReverse(Mandant man, string artikelnummer, int auspraegungId, string charge)
        {
            try
            {
                // Reads a separate mode setting for clearing; it is independent of the mode used
                // for flagging.
                ChargenConstants.FreigabeStatusPelriroOpKlaerungReverse setting = (ChargenConstants.FreigabeStatusPelriroOpKlaerungReverse)ConversionHelper.ToInt16(man.PropertyManager.GetValue(250203897));

                if (setting == ChargenConstants.FreigabeStatusPelriroOpKlaerungReverse.KeinePruefung) return;
                else
                {
                    string memo = ConversionHelper.ToString(man.PropertyManager.GetValue(250203898));
                    // Starts as true so that the loop can AND each batch's result into it. If
                    // GetBelegChargen returns no batches, it stays true and clearing goes ahead.
                    bool writeMemoAsOpKlaerungReverse = true;

                    // Collects the distinct batches on documents linked to the given batch, in the
                    // "Artikelnummer::AuspraegungID::Charge" form that is split below.
                    List<string> belegChargen = GetBelegChargen(man, artikelnummer, auspraegungId, charge);
                    //Prüfung
                    string[] sep = new[] { "::" };
                    foreach (string belChg in belegChargen)
                    {
                        string[] split = belChg.Split(sep, StringSplitOptions.RemoveEmptyEntries);

                        FreigabeStatus status = ChargeData.GetFreigabeStatus(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(),
                            man.Id, ConversionHelper.ToString(split[0]), ConversionHelper.ToInt32(split[1]), ConversionHelper.ToString(split[2]));
                        // Each case ANDs its test into the flag, so one failing batch keeps it
                        // false. A mode value not listed leaves the flag unchanged, so any other
                        // mode does not block clearing.
                        switch (setting)
                        {
                            case ChargenConstants.FreigabeStatusPelriroOpKlaerungReverse.Freigegeben:
                                writeMemoAsOpKlaerungReverse &= status == FreigabeStatus.FREIGEGEBEN;
                                break;
                            case ChargenConstants.FreigabeStatusPelriroOpKlaerungReverse.Sonderfreigabe:
                                writeMemoAsOpKlaerungReverse &= status == FreigabeStatus.SONDERFREIGABE;
                                break;
                            case ChargenConstants.FreigabeStatusPelriroOpKlaerungReverse.FreigegebenSonderfreigabe:
                                writeMemoAsOpKlaerungReverse &= status == FreigabeStatus.FREIGEGEBEN || status == FreigabeStatus.SONDERFREIGABE;
                                break;
                        }
                        // Stops at the first batch that fails, because the result can no longer
                        // become true.
                        if (!writeMemoAsOpKlaerungReverse)
                        {
                            break;
                        }
                    }

                    //Klärungsstatus entfernen, wenn bei allen Belegen die Bedingung erfüllt ist. (Klärungsstatus ist je Fi-Transaktion.)
                    if (!writeMemoAsOpKlaerungReverse) return;

                    // Only open items that are not written off and are still flagged come back, so
                    // items that were never flagged are left untouched.
                    List<int> fiTanForChargen = GetFibuTanForChargen(man, artikelnummer, auspraegungId, charge);

                    foreach (int fibuTan in fiTanForChargen)
                    {
                        StringBuilder sb = new StringBuilder();
                        // Resets Klaerung to 0 and removes each occurrence of a space plus the
                        // memo text. Example: "Info Sperre" with memo text "Sperre" becomes
                        // "Info". Text added by hand without the leading space stays in place.
                        sb.Append("update ELBELOROpHauptsatz set Klaerung = 0, Memo = REPLACE(CONVERT(varchar(max), ISNULL(Memo, '')), ' ' + @Memo, '') where Mandant = @Mandant and [Tan] = @FibuTan");
                        IGenericCommand command = man.MainDevice.GenericConnection.CreateSqlStringCommand(sb.ToString(), true);
                        command.AppendInParameter("Mandant", typeof(Int16), man.Id);
                        command.AppendInParameter("FibuTan", typeof(int), fibuTan);
                        command.AppendInParameter("Memo", typeof(string), memo);

                        try
                        {
                            // Each TAN is updated by its own command. An exception stops the loop,
                            // so later TANs stay unchanged unless the caller's transaction is
                            // rolled back.
                            command.ExecuteNonQuery();
                        }
                        catch (Exception)
                        {
                            throw;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>Lädt die Belegchargen (als Belegart konfiguriert mit Nachweispflicht), die geliefert wurden.
        /// (x:Artikelnummer, y:AuspraegungId y:Charge)</summary>
        /// <remarks>--1756--</remarks>
        private static List<string> GetBelegChargen(Mandant man, string artikelnummer, int auspraegungId, string charge)
        {
            List<string> liste = new List<string>();

            //Sql-Statement
            StringBuilder sb = new StringBuilder();
            // Recursive CTE. The anchor selects the documents that have a position with the given
            // article, variant and batch, at nesting level 0.
            sb.Append(" With Belege(Belegkennzeichen, BelegArt, Belegjahr, Belegnummer, BelID, ReferenzBelID, Mandant, MitNachweisPflicht, NestedLevel)");
            sb.Append(" As (");
            sb.Append("      Select b.Belegkennzeichen, b.Belegart, b.Belegjahr, b.Belegnummer, b.BelID, b.ReferenzBelID, b.Mandant, ba.MitNachweisPflicht, 0 As NestedLevel");
            // The readuncommitted hints let the query read uncommitted rows and do not wait on
            // locks held by other transactions.
            sb.Append("      From KHKEKBelege As b with (readuncommitted)");
            sb.Append("       INNER Join KHKEKBelegarten As ba with (readuncommitted)");
            sb.Append("        On ba.Kennzeichen = b.Belegkennzeichen");
            sb.Append(" \t  inner Join KHKEKBelegePositionen bp with (readuncommitted)");
            sb.Append("        On bp.Mandant = b.Mandant");
            sb.Append(" \t   And bp.BelID = b.BelID");
            sb.Append(" \t  inner Join KHKEKBelegePositionenChargen bpc with (readuncommitted)");
            sb.Append("        On bpc.Mandant = bp.Mandant");
            sb.Append(" \t   And bpc.BelPosId = bp.BelPosID");
            sb.Append(" \t  WHERE b.Mandant = @Mandant");
            sb.Append(" \t   And bpc.Charge = @Charge");
            sb.Append(" \t   And bp.Artikelnummer = @Artikelnummer");
            sb.Append(" \t   And bp.AuspraegungID = @AuspraegungID");
            sb.Append(" \t  UNION ALL");
            // The recursive part adds the documents whose BelID matches the ReferenzBelID of an
            // already found document, so it follows the reference chain. Recursion ends when no
            // new rows appear. SQL Server's default limit of 100 levels raises an error on longer
            // chains.
            sb.Append("       Select b.Belegkennzeichen, b.Belegart, b.Belegjahr, b.Belegnummer, b.BelID, b.ReferenzBelID, b.Mandant, ba.MitNachweisPflicht, NestedLevel + 1");
            sb.Append("       From KHKEKBelege As b with (readuncommitted)");
            sb.Append("        INNER Join KHKEKBelegarten As ba with (readuncommitted)");
            sb.Append("         On ba.Kennzeichen = b.Belegkennzeichen   ");
            sb.Append(" \t   INNER Join Belege");
            sb.Append("         On Belege.Mandant = b.Mandant");
            sb.Append(" \t\tAnd Belege.ReferenzBelID = b.BelID");
            sb.Append(" \t)");
            // For all collected documents, returns every distinct article, variant and batch on
            // their positions, limited to batches that have a record in ELBELORChargen.
            sb.Append("  Select distinct");
            sb.Append("  bp.Artikelnummer");
            sb.Append("  , bp.AuspraegungID");
            sb.Append("  , bpc.Charge");
            sb.Append("  , c.abaFreigabeStatus");
            sb.Append("  From Belege b with (readuncommitted)");
            sb.Append("   inner Join KHKEKBelegePositionen bp with (readuncommitted)");
            sb.Append("    On bp.Mandant = b.Mandant");
            sb.Append("    And bp.BelID = b.BelID");
            sb.Append("   inner Join KHKEKBelegePositionenChargen bpc with (readuncommitted)");
            sb.Append("    On bpc.Mandant = bp.Mandant");
            sb.Append("    And bpc.BelPosId = bp.BelPosID");
            sb.Append("   inner Join ELBELORChargen c with (readuncommitted)");
            sb.Append("    On bpc.Mandant = c.Mandant");
            sb.Append("    And bpc.Charge = c.Charge");
            sb.Append("    And bp.Artikelnummer = c.Artikel");
            sb.Append("    And bp.AuspraegungID = c.AuspraegungID");
            // Only documents whose document type has MitNachweisPflicht set (stored as -1)
            // contribute batches.
            sb.Append("  where b.MitNachweisPflicht = -1");

            //Command
            IGenericCommand command = man.MainDevice.GenericConnection.CreateSqlStringCommand(sb.ToString(), true);
            command.AppendInParameter("Mandant", typeof(Int16), man.Id);
            command.AppendInParameter("Artikelnummer", typeof(string), artikelnummer);
            command.AppendInParameter("AuspraegungID", typeof(int), auspraegungId);
            command.AppendInParameter("Charge", typeof(string), charge);

            try
            {
                using (IGenericReader reader = command.ExecuteReader())
                {
                    while (reader.Read())
                    {
                        // The key format must match the "::" split in both SetStatus methods; a
                        // part that itself contains "::" would break that split.
                        string key = String.Format("{0}::{1}::{2}", reader.GetString("Artikelnummer")
                                                                               , reader.GetInt32("AuspraegungID")
                                                                               , reader.GetString("Charge"));
                        // Removes duplicates in the list as well. Rows that differ only in
                        // abaFreigabeStatus produce the same key.
                        if (!liste.Contains(key))
                            liste.Add(key);
                    }
                }
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }

            return liste;
        }

        /// <summary>Lädt die Fibu-Transaktionen von Belegchargen (als Belegart konfiguriert mit Nachweispflicht), die geliefert wurden.
        /// (x:Artikelnummer, y:AuspraegungId y:Charge)</summary>
        /// <remarks>--1757--</remarks>
        private static List<int> GetFibuTanForChargen(Mandant man, string artikelnummer, int auspraegungId, string charge)
        {
            List<int> liste = new List<int>();

            //Sql-Statement
            StringBuilder sb = new StringBuilder();
            // Same anchor as in GetBelegChargen, but this CTE also carries each document's
            // FibuTAN.
            sb.Append(" With Belege (Belegkennzeichen, BelegArt, Belegjahr, Belegnummer, BelID, ReferenzBelID, Mandant, MitNachweisPflicht, FibuTAN, NestedLevel)");
            sb.Append("  As (");
            sb.Append("       Select b.Belegkennzeichen, b.Belegart, b.Belegjahr, b.Belegnummer, b.BelID, b.ReferenzBelID, b.Mandant, ba.MitNachweisPflicht, b.FibuTAN, 0 As NestedLevel");
            sb.Append(" \t  FROM KHKEKBelege As b");
            sb.Append(" \t   INNER JOIN KHKEKBelegarten As ba");
            sb.Append(" \t    On ba.Kennzeichen = b.Belegkennzeichen");
            sb.Append(" \t  inner join KHKEKBelegePositionen bp");
            sb.Append(" \t   on bp.Mandant = b.Mandant");
            sb.Append(" \t   and bp.BelID = b.BelID");
            sb.Append(" \t  inner join KHKEKBelegePositionenChargen bpc");
            sb.Append(" \t   on bpc.Mandant = bp.Mandant");
            sb.Append(" \t   and bpc.BelPosId = bp.BelPosID");
            sb.Append(" \t  WHERE b.Mandant = @Mandant");
            sb.Append(" \t   And bpc.Charge = @Charge");
            sb.Append(" \t   And bp.Artikelnummer = @Artikelnummer");
            sb.Append(" \t   And bp.AuspraegungID = @AuspraegungID");
            sb.Append(" \t  UNION ALL");
            sb.Append(" \t  Select b.Belegkennzeichen, b.Belegart, b.Belegjahr, b.Belegnummer, b.BelID, b.ReferenzBelID, b.Mandant, ba.MitNachweisPflicht, b.FibuTAN, NestedLevel + 1");
            sb.Append(" \t  FROM KHKEKBelege As b");
            sb.Append(" \t   INNER JOIN KHKEKBelegarten As ba");
            sb.Append(" \t    On ba.Kennzeichen = b.Belegkennzeichen");
            sb.Append(" \t   INNER JOIN Belege");
            sb.Append(" \t    On Belege.Mandant = b.Mandant");
            // Here the join runs the opposite way to GetBelegChargen: it adds documents whose
            // ReferenzBelID points to an already found document, that is, documents that refer to
            // the found ones.
            sb.Append(" \t\tAnd Belege.BelID = b.ReferenzBelID");
            sb.Append(" \t)");
            sb.Append("  Select FibuTAN");
            sb.Append("  from Belege b");
            sb.Append("   inner join ELBELOROpHauptsatz o");
            sb.Append("    on o.Mandant = b.Mandant");
            sb.Append("    and o.[Tan] = b.FibuTAN");
            // Keeps only open items that are not written off (IstAusgebucht NULL or 0) and are
            // still flagged (Klaerung not 0). NULLs count as 0.
            sb.Append("  where ISNULL(o.IstAusgebucht, 0) = 0 and isnull(o.Klaerung, 0) <> 0");

            //Command
            IGenericCommand command = man.MainDevice.GenericConnection.CreateSqlStringCommand(sb.ToString(), true);
            command.AppendInParameter("Mandant", typeof(Int16), man.Id);
            command.AppendInParameter("Artikelnummer", typeof(string), artikelnummer);
            command.AppendInParameter("AuspraegungID", typeof(int), auspraegungId);
            command.AppendInParameter("Charge", typeof(string), charge);

            try
            {
                using (IGenericReader reader = command.ExecuteReader())
                {
                    while (reader.Read())
                    {
                        // A TAN reached by several documents is added only once, so each open item
                        // is updated a single time.
                        if (!liste.Contains(reader.GetInt32("FibuTan")))
                            liste.Add(reader.GetInt32("FibuTan"));
                    }
                }
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }

            return liste;
        }

        /// <summary>
        /// Turns an analysis value into display text according to its user-defined field type. The
        /// useInvariantCulture argument is passed on to every conversion, so the output can be
        /// independent of the current culture.
        /// </summary>
        public static string FormatAnalysenWert(object wert, UserDefinedFieldTypEnum? typ, short? nks, bool useInvariantCulture)
        {
            // A null value returns null, not an empty string, so callers can tell a missing value
            // from an empty one.
            if (wert == null) return null;

            // Without a field type, the raw value is converted to text unchanged.
            if (!typ.HasValue) return ConversionHelper.ToString(wert, useInvariantCulture);

            switch (typ)
            {
                case UserDefinedFieldTypEnum.Ja_Nein_Feld:
                    return ToJaNeinString(ConversionHelper.ToBoolean(wert));
                case UserDefinedFieldTypEnum.Text_Feld:
                    return ConversionHelper.ToString(wert, useInvariantCulture);
                case UserDefinedFieldTypEnum.Zeitfeld:
                    // A date that DateTimeHelper does not accept as valid gives an empty string
                    // rather than a formatted placeholder date.
                    if (DateTimeHelper.IsValidDateTime(ConversionHelper.ToDateTime(wert)))
                        return ConversionHelper.ToString(ConversionHelper.ToDateTime(wert), useInvariantCulture);
                    return string.Empty;
                case UserDefinedFieldTypEnum.Zahlenfeld_Schluessel:
                case UserDefinedFieldTypEnum.Zahlenfeld_Integer:
                    // Key and integer fields are converted to Int32 first, so an input such as 3.0
                    // is output as "3".
                    return ConversionHelper.ToString(ConversionHelper.ToInt32(wert), useInvariantCulture);
                case UserDefinedFieldTypEnum.Zahlenfeld_Real:
                    // With a number of decimal places, the value is rounded first. Math.Round on
                    // decimal rounds half to even by default: with nks 2, 3.14159 gives 3.14 and
                    // 2.345 gives 2.34. Without nks, the full decimal is output.
                    return nks != null
                               ? ConversionHelper.ToString(Math.Round(ConversionHelper.ToDecimal(wert), nks.Value), useInvariantCulture)
                               : ConversionHelper.ToString(ConversionHelper.ToDecimal(wert), useInvariantCulture);
                // Any other field type falls back to plain text conversion.
                default:
                    return ConversionHelper.ToString(wert, useInvariantCulture);
            }
        }

        /// <summary>
        /// Returns the localized Ja or Nein text from the project resources, so the output follows
        /// the resource culture.
        /// </summary>
        public static string ToJaNeinString(bool value)
        {
            return value ? belnetor.Sage100.Wawi.RENROZO.Chargen.Properties.Resources.Ja : belnetor.Sage100.Wawi.RENROZO.Chargen.Properties.Resources.Nein;
        }

    }
}
