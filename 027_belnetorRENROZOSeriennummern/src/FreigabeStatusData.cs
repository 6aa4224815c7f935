/*
 * Applies a release command to one serial number and records it. SetFreigabeStatus first clears
 * block reasons and special releases through their data classes, writing a new record where the
 * command needs one. It then logs the command to a tracking table and updates the status columns
 * of the abaSeriennummern row. When the command has no reason text, the text is looked up through
 * FreigabeFunctions. Every write uses the caller's connection and transaction, so all steps of one
 * command fall within that transaction.
 */
using belnetor.Shared;
using belnetor.Shared.Data;
using Dapper;
using System;
using System.Data;

namespace belnetor.RENROZO.Seriennummern
{
    public static class FreigabeStatusData
    {
        private const string _table = "abaSeriennummernFreigabeStatusTracking";
        /// <summary>
        /// Built once, on first use of the class, from the item type's own insert mapping.
        /// InsertTrackingStatus binds each command's properties to this statement by name.
        /// </summary>
        private readonly static string _insertStatementTracking = new FreigabeCommandItem().GetSqlInsertString(_table);


        public static void InsertTrackingStatus(IDbConnection conn, IDbTransaction trans, FreigabeCommandItem item)
        {
            conn.Execute(_insertStatementTracking, item, trans);
        }

        /// <summary>
        /// Fills GrundBezeichnung from Grund only for Sonderfreigabe and Sperrgrund commands; any
        /// other command leaves the item unchanged. If the lookup finds no group, the text becomes
        /// null.
        /// </summary>
        public static void InitBezeichnung(IDbConnection conn, IDbTransaction trans, short manId, FreigabeCommandItem item)
        {
            if (item.FreigabeStatusNeu == FreigabeStatusCommand.Sonderfreigabe) item.GrundBezeichnung = FreigabeFunctions.FreigabeBezeichnung(conn, trans, manId, item.Grund);
            if (item.FreigabeStatusNeu == FreigabeStatusCommand.Sperrgrund) item.GrundBezeichnung = FreigabeFunctions.SperrgrundBezeichnung(conn, trans, manId, item.Grund);
        }

        private static void SetSperrgrund(IDbConnection conn, IDbTransaction trans, FreigabeCommandItem config)
        {
            // Text already on the command wins. Only blank or whitespace text triggers the lookup.
            if (string.IsNullOrWhiteSpace(config.GrundBezeichnung)) InitBezeichnung(conn, trans, config.Mandant, config);
            // The acting user falls back to StatusBenutzer when Benutzer is empty. IstGesperrt
            // uses -1 as its true value, the same convention as istFreigegeben = -1 in
            // SetFreigabeStatus.
            var sfSperr = new SeriennummerSperrgrundItem
            {
                Mandant = config.Mandant,
                Artikelnummer = config.Artikelnummer,
                AuspraegungID = config.AuspraegungId,
                Seriennummer = config.Seriennummer,
                GesperrtDatum = config.StatusDatum,
                GesperrtBearbeiter = (string.IsNullOrEmpty(config.Benutzer) ? config.StatusBenutzer : config.Benutzer),
                Massnahme = config.Massnahme,
                Kommentar = config.Kommentar,
                Sperrgrund = config.Grund,
                Bezeichnung = config.GrundBezeichnung,
                IstGesperrt = -1,
            };
            SeriennummerSperrgrundData.Upsert(conn, trans, sfSperr);
        }

        private static void SetSonderfreigabe(IDbConnection conn, IDbTransaction trans, FreigabeCommandItem config)
        {
            if (string.IsNullOrWhiteSpace(config.GrundBezeichnung)) InitBezeichnung(conn, trans, config.Mandant, config);
            // Unlike the block record, StatusDatum is the current time here, while FreigabeDatum
            // takes the command's StatusDatum.
            var sfFrei = new SeriennummerSonderfreigabeItem
            {
                Mandant = config.Mandant,
                Artikelnummer = config.Artikelnummer,
                AuspraegungID = config.AuspraegungId,
                Seriennummer = config.Seriennummer,
                StatusDatum = DateTime.Now,
                StatusBearbeiter = config.StatusBenutzer,
                FreigabeDatum = config.StatusDatum,
                FreigabeBearbeiter = (string.IsNullOrEmpty(config.Benutzer) ? config.StatusBenutzer : config.Benutzer),
                Sonderfreigabe = config.Grund,
                Bezeichnung = config.GrundBezeichnung,
                Aktiv = true,
            };
            SeriennummerSonderfreigabeData.Upsert(conn, trans, sfFrei);
        }

        /// <summary>
        /// Each branch that sets a status first resets the opposite kind of record. A block clears
        /// special releases, and a special release clears blocks. Grundfreigabe and the waiting
        /// states clear both.
        /// </summary>
        public static void SetFreigabeStatus(IDbConnection conn, IDbTransaction trans, FreigabeCommandItem command)
        {
            bool resetGrund = true;
            short? istFreigegeben = null;
            string freigegebenVon = null;
            DateTime? freigabedatum = null;
            // These defaults also apply to any command value the switch does not list. In that
            // case the serial gets kNichtGeprueft, the tracking row is written and the update
            // runs.
            FreigabeStatus freigabeStatus = FreigabeStatus.kNichtGeprueft;
            switch (command.FreigabeStatusNeu)
            {
                case FreigabeStatusCommand.nichtGeprueft:
                case FreigabeStatusCommand.Wartend:
                    SeriennummerSonderfreigabeData.ResetAllSonderfreigaben(conn, trans, command.Mandant, command.Artikelnummer, command.AuspraegungId, command.Seriennummer, command.Benutzer); // alle Sonderfreigaben zurücksetzen
                    SeriennummerSperrgrundData.ResetAllSperrgrunde(conn, trans, command.Mandant, command.Artikelnummer, command.AuspraegungId, command.Seriennummer, command.Benutzer); // alle Sperrgründe zurücksetzen
                    // Unchecked and waiting commands both end as kWarte_auf_Freigabe.
                    // istFreigegeben stays null, so the flag column is written as NULL.
                    freigabeStatus = FreigabeStatus.kWarte_auf_Freigabe;
                    break;

                case FreigabeStatusCommand.Sperrgrund:
                    SeriennummerSonderfreigabeData.ResetAllSonderfreigaben(conn, trans, command.Mandant, command.Artikelnummer, command.AuspraegungId, command.Seriennummer, command.Benutzer); // alle Sonderfreigaben zurücksetzen
                    SetSperrgrund(conn, trans, command);
                    // A value of 0 means not released. It also forces the date and user columns
                    // into the update, where their null values clear them.
                    istFreigegeben = 0;
                    freigabeStatus = FreigabeStatus.kGesperrt;
                    break;

                case FreigabeStatusCommand.Grundfreigabe:
                    SeriennummerSperrgrundData.ResetAllSperrgrunde(conn, trans, command.Mandant, command.Artikelnummer, command.AuspraegungId, command.Seriennummer, command.Benutzer); // alle Sperrgründe zurücksetzen
                    SeriennummerSonderfreigabeData.ResetAllSonderfreigaben(conn, trans, command.Mandant, command.Artikelnummer, command.AuspraegungId, command.Seriennummer, command.Benutzer); // alle Sonderfreigaben zurücksetzen
                    istFreigegeben = -1;
                    freigegebenVon = command.Benutzer;
                    freigabedatum = DateTime.Now;
                    freigabeStatus = FreigabeStatus.kFreigegeben;
                    break;

                case FreigabeStatusCommand.Sonderfreigabe:
                    SeriennummerSperrgrundData.ResetAllSperrgrunde(conn, trans, command.Mandant, command.Artikelnummer, command.AuspraegungId, command.Seriennummer, command.Benutzer); // alle Sperrgründe zurücksetzen
                    SetSonderfreigabe(conn, trans, command);
                    freigegebenVon = command.Benutzer;
                    freigabedatum = DateTime.Now;
                    istFreigegeben = -1;
                    freigabeStatus = FreigabeStatus.kSonderfreigabe;

                    break;

                // Removes only the special release whose number is in Grund. Setting resetGrund to
                // false skips both the tracking insert and the row update, so the serial's status
                // column keeps its current value.
                case FreigabeStatusCommand.deleteSonderfreigabeAndSetSperre:
                    SeriennummerSonderfreigabeData.ResetSonderfreigaben(conn, trans, command.Mandant, command.Artikelnummer, command.AuspraegungId, command.Seriennummer, new int[] { command.Grund }, command.Benutzer);
                    resetGrund = false;
                    break;

                case FreigabeStatusCommand.deleteSperreAndSetSonderfreigabe:
                    // Mirrors the branch above: only the block with number Grund is removed, and
                    // the status row is left unchanged.
                    SeriennummerSperrgrundData.ResetSperrgrunde(conn, trans, command.Mandant, command.Artikelnummer, command.AuspraegungId, command.Seriennummer, new int[] { command.Grund }, command.Benutzer);
                    resetGrund = false;
                    break;
            }
            // Tabelle gefüllt, freigabestatus setzen
            if (resetGrund)
            {
                InsertTrackingStatus(conn, trans, command); // Tracking speichern

                string statement = "update abaSeriennummern set abaFreigabeStatus = @freigabeStatus, USER_istFreigegeben = @istFreigegeben";
                // Date and user columns are written only when they are set or when the serial is
                // being blocked; otherwise the stored values stay. For example, Sonderfreigabe
                // writes both, and Wartend writes neither.
                if (freigabedatum != null || istFreigegeben == 0) statement += ", USER_Freigabedatum = @Freigabedatum";
                if (freigegebenVon != null || istFreigegeben == 0) statement += ", USER_FreigegebenVon = @FreigegebenVon";
                // Passing -1 keeps the stored USER_Sperrgrund. Released states (istFreigegeben -1)
                // pass -1, and every other state passes command.Grund. For example, Sperrgrund
                // with Grund 7 stores 7, and Wartend also stores its Grund.
                statement += ", USER_Sperrgrund = CASE ISNULL(@Sperrgrund, -1) WHEN -1 THEN USER_Sperrgrund ELSE @Sperrgrund END" +
                    // Pro Mandant ein Seriennummer aktualisieren 
                    @" where Mandant = @manId and Artikelnummer = @artikelnummer and AuspraegungId = @auspraegungId and Seriennummer = @seriennummer";
                conn.Execute(statement, new { freigabeStatus = (short)freigabeStatus, istFreigegeben, freigabedatum, freigegebenVon, manId = command.Mandant, auspraegungId = command.AuspraegungId, Sperrgrund = (istFreigegeben ?? 0) == -1 ? -1 : command.Grund, artikelnummer = command.Artikelnummer, seriennummer = command.Seriennummer }, trans);
            }
        }
    }
}
