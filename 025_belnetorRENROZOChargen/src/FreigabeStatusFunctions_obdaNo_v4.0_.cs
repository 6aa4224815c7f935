/*
 * Applies a release command to one lot. SetFreigabeStatus picks the reset and write steps by
 * command type. SetSperrgrund and SetSonderfreigabe fill in a missing reason label through
 * InitBezeichnung and then upsert one reason row. Unless the command withdraws a single reason, a
 * tracking row is inserted and the status columns are updated afterwards. All statements run on
 * the caller's transaction, so the caller decides whether they are committed together or rolled
 * back together.
 */
using Dapper;
using System;
using System.Data;
using belnetor.Shared;
using belnetor.Shared.Data;
namespace belnetor.RENROZO.Chargen
{
    /// <summary>
    /// Applies a release command to one lot inside the caller's transaction. It adjusts the
    /// special-release and block-reason rows, logs the command and writes the status columns on
    /// ELBELORChargen.
    /// </summary>
    public static class FreigabeStatusData
    {
        private const string _table = "dalnoViaFreigabeStatusTracking";
        /// <summary>
        /// Built once at type load by SqlBuilder from a FreigabeCommandItem instance and the
        /// tracking table name.
        /// </summary>
        static readonly string _insertStatementTracking = SqlBuilder.GetSqlInsertString(new FreigabeCommandItem(), "dalnoViaFreigabeStatusTracking");
        public static void InsertTrackingStatus(IDbConnection conn, IDbTransaction trans, FreigabeCommandItem item)
        {
            conn.Execute(_insertStatementTracking, item, trans);
        }

        /// <summary>
        /// Only block and special-release commands get a label. Each looks up its reason number
        /// under its own group type, and other commands leave GrundBezeichnung unchanged.
        /// </summary>
        public static void InitBezeichnung(IDbConnection conn, IDbTransaction trans, short manId, FreigabeCommandItem item)
        {
            if (item.FreigabeStatusNeu == FreigabeStatusCommand.Sonderfreigabe)
                item.GrundBezeichnung = FreigabeFunctions.FreigabeBezeichnung(conn, trans, manId, item.Grund);
            if (item.FreigabeStatusNeu == FreigabeStatusCommand.Sperren)
                item.GrundBezeichnung = FreigabeFunctions.SperrgrundBezeichnung(conn, trans, manId, item.Grund);
        }

        static void SetSperrgrund(IDbConnection conn, IDbTransaction trans, FreigabeCommandItem config)
        {
            // An existing label on the command is kept; the lookup runs only when none is given.
            if (string.IsNullOrWhiteSpace(config.GrundBezeichnung))
                InitBezeichnung(conn, trans, config.Mandant, config);
            // IstGesperrt -1 marks the row as blocked. The blocking user falls back to
            // StatusBenutzer when Benutzer is empty.
            var item = new ChargeSperrgrundItem()
            {
                Mandant = config.Mandant,
                Artikelnummer = config.Artikelnummer,
                AuspraegungID = config.AuspraegungId,
                Charge = config.Charge,
                GesperrtDatum = config.StatusDatum,
                GesperrtBearbeiter = string.IsNullOrEmpty(config.Benutzer) ? config.StatusBenutzer : config.Benutzer,
                Massnahme = config.Massnahme,
                Kommentar = config.Kommentar,
                Sperrgrund = config.Grund,
                Bezeichnung = config.GrundBezeichnung,
                IstGesperrt = -1
            };
            ChargeSperrgrundData.Upsert(conn, trans, item);
        }

        static void SetSonderfreigabe(IDbConnection conn, IDbTransaction trans, FreigabeCommandItem config)
        {
            if (string.IsNullOrWhiteSpace(config.GrundBezeichnung))
                InitBezeichnung(conn, trans, config.Mandant, config);
            // Aktiv true makes the row visible to GetAktiv. StatusDatum is the current time, while
            // FreigabeDatum comes from the command.
            var item = new ChargeSonderfreigabeItem()
            {
                Mandant = config.Mandant,
                Artikelnummer = config.Artikelnummer,
                AuspraegungID = config.AuspraegungId,
                Charge = config.Charge,
                StatusDatum = DateTime.Now,
                StatusBearbeiter = config.StatusBenutzer,
                FreigabeDatum = config.StatusDatum,
                FreigabeBearbeiter = string.IsNullOrEmpty(config.Benutzer) ? config.StatusBenutzer : config.Benutzer,
                Sonderfreigabe = config.Grund,
                Bezeichnung = config.GrundBezeichnung,
                Aktiv = true
            };
            ChargeSonderfreigabeData.Upsert(conn, trans, item);
        }

        public static void SetFreigabeStatus(IDbConnection conn, IDbTransaction trans, FreigabeCommandItem command)
        {
            var insertTracking = true;
            // The flag uses -1 for released, 0 for not released and null for undecided; the status
            // enum starts at Unbekannt.
            short? istFreigegeben = null;
            string freigegebenVon = null;
            DateTime? freigabeDatum = null;
            var abaFreigabeStatus = FreigabeStatus.Unbekannt;
            // A command value not listed below resets nothing, but still reaches the update and
            // writes Unbekannt with null release columns.
            switch (command.FreigabeStatusNeu)
            {
                // A new lot and a re-release both deactivate every block and special-release
                // reason and set the lot back to open.
                case FreigabeStatusCommand.Neu:
                case FreigabeStatusCommand.Wiederfreigabe:
                    ChargeSonderfreigabeData.ResetAllSonderfreigaben(conn, trans, command.Mandant, command.Artikelnummer, command.AuspraegungId, command.Charge, command.Benutzer);
                    ChargeSperrgrundData.ResetAllSperrgrunde(conn, trans, command.Mandant, command.Artikelnummer, command.AuspraegungId, command.Charge, command.Benutzer);
                    istFreigegeben = null;
                    freigegebenVon = null;
                    freigabeDatum = null;
                    abaFreigabeStatus = FreigabeStatus.Offen;
                    break;
                // Blocking clears special releases but leaves other active block reasons in place
                // before adding this one.
                case FreigabeStatusCommand.Sperren:
                    ChargeSonderfreigabeData.ResetAllSonderfreigaben(conn, trans, command.Mandant, command.Artikelnummer, command.AuspraegungId, command.Charge, command.Benutzer);
                    SetSperrgrund(conn, trans, command);
                    istFreigegeben = 0;
                    freigegebenVon = null;
                    freigabeDatum = null;
                    abaFreigabeStatus = FreigabeStatus.Gesperrt;
                    break;
                case FreigabeStatusCommand.Freigeben:
                    // A plain release deactivates all reasons of both kinds.
                    ChargeSperrgrundData.ResetAllSperrgrunde(conn, trans, command.Mandant, command.Artikelnummer, command.AuspraegungId, command.Charge, command.Benutzer);
                    ChargeSonderfreigabeData.ResetAllSonderfreigaben(conn, trans, command.Mandant, command.Artikelnummer, command.AuspraegungId, command.Charge, command.Benutzer);
                    istFreigegeben = -1;
                    freigegebenVon = command.Benutzer;
                    freigabeDatum = DateTime.Now;
                    abaFreigabeStatus = FreigabeStatus.Freigegeben;
                    break;
                case FreigabeStatusCommand.Sonderfreigabe:
                    // A special release clears the blocks but keeps other active special releases
                    // beside the new one.
                    ChargeSperrgrundData.ResetAllSperrgrunde(conn, trans, command.Mandant, command.Artikelnummer, command.AuspraegungId, command.Charge, command.Benutzer);
                    SetSonderfreigabe(conn, trans, command);
                    istFreigegeben = -1;
                    freigegebenVon = command.Benutzer;
                    freigabeDatum = DateTime.Now;
                    abaFreigabeStatus = FreigabeStatus.Sonderfreigegeben;
                    break;
                // Withdrawals deactivate only the single reason in Grund. They write no tracking
                // row and leave the status columns on ELBELORChargen untouched.
                case FreigabeStatusCommand.SonderfreigabeRuecknahme:
                    ChargeSonderfreigabeData.ResetSonderfreigaben(conn, trans, command.Mandant, command.Artikelnummer, command.AuspraegungId, command.Charge, new int[] { command.Grund }, command.Benutzer);
                    insertTracking = false;
                    break;
                case FreigabeStatusCommand.SperreRuecknahme:
                    ChargeSperrgrundData.ResetSperrgrunde(conn, trans, command.Mandant, command.Artikelnummer, command.AuspraegungId, command.Charge, new int[] { command.Grund }, command.Benutzer);
                    insertTracking = false;
                    break;
            }
            
            if (insertTracking)
            {
                // The command is logged before the status columns change, in the same transaction.
                InsertTrackingStatus(conn, trans, command);
                // When @Sperrgrund is -1 or null, the CASE keeps the stored USER_Sperrgrund;
                // otherwise it writes the new value.
                var sqlCmd = "update ELBELORChargen set abaFreigabeStatus = @freigabeStatus, USER_istFreigegeben = @istFreigegeben, USER_Freigabedatum = @Freigabedatum, USER_FreigegebenVon = @FreigegebenVon, USER_Sperrgrund = CASE ISNULL(@Sperrgrund, -1) WHEN -1 THEN USER_Sperrgrund ELSE @Sperrgrund END where Mandant = @manId and Artikel = @artikel and AuspraegungId = @auspraegungId and Charge = @charge";
                var param = new
                {
                    freigabeStatus = (short)abaFreigabeStatus,
                    istFreigegeben = istFreigegeben,
                    Freigabedatum = freigabeDatum,
                    FreigegebenVon = freigegebenVon,
                    manId = command.Mandant,
                    auspraegungId = command.AuspraegungId,
                    Sperrgrund = istFreigegeben == -1 ? -1 : command.Grund,
                    artikel = command.Artikelnummer,
                    charge = command.Charge
                };
                conn.Execute(sqlCmd, param, trans);
            }
        }
    }
}
