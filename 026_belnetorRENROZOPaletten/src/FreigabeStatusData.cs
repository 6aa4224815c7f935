/*
 * Writes a pallet's lock reason or special release to the database from a FreigabeCommandItem.
 * Both setters first fill in the reason's description when the command carries none. They then
 * build a row item and upsert it through PaletteSperrgrundData or PaletteSonderFreigabeData, on
 * the caller's connection and transaction. The local FreigabeCommandItem subclass adds the pallet
 * key, Versandeinheit and BelegJahr, to the shared command. MassFreigabeCommandItem extends it
 * further with a list of pallet keys.
 */
using System;
using System.Collections.Generic;
using System.Data;
using belnetor.RENROZO.Chargen;
using belnetor.Shared.Data;
using belnetor.Shared.FromSage;
using belnetor.Shared;
using FreigabeFunctions = belnetor.RENROZO.Chargen.FreigabeFunctions;
using belnetor.RENROZO.Seriennummern;
using Dapper;
namespace belnetor.RENROZO.Paletten
{
    public static class FreigabeStatusData
    {
        /// <summary>
        /// The lookup is chosen by FreigabeStatusNeu, not by which setter called it. Sonderfreigabe
        /// reads a release description and Gesperrt reads a lock-reason description. Any other
        /// status leaves GrundBezeichnung as it was.
        /// </summary>
        public static void InitBezeichnung(IDbConnection conn, IDbTransaction trans, short manId, FreigabeCommandItem item)
        {
            if (item.FreigabeStatusNeu == FreigabeStatusCommand.Sonderfreigabe)
                item.GrundBezeichnung = FreigabeFunctions.FreigabeBezeichnung(conn, trans, manId, item.Grund);

            if(item.FreigabeStatusNeu == FreigabeStatusCommand.Gesperrt)
                item.GrundBezeichnung = FreigabeFunctions.SperrgrundBezeichnung(conn, trans, manId, item.Grund);
        }
        public static void SetSperrgrund(IDbConnection conn, IDbTransaction trans, FreigabeCommandItem config)
        {
            // A description already supplied by the caller is kept, so the database lookup runs
            // only when the field is null, empty or whitespace.
            if (String.IsNullOrWhiteSpace(config.GrundBezeichnung)) InitBezeichnung(conn, trans, config.Mandant, config);

            // IstGesperrt = -1 marks the lock as active, which is the value
            // PaletteSperrgrundData.GetAktiv and the reset methods filter on. The editor is
            // Benutzer, or StatusBenutzer when Benutzer is null or empty.
            var sgItem = new PaletteSperrgrundItem()
            {
                Mandant = config.Mandant,
                Versandeinheit = config.Versandeinheit,
                Belegjahr = config.BelegJahr,
                GesperrtDatum = config.StatusDatum,
                GesperrtBearbeiter = String.IsNullOrEmpty(config.Benutzer) ? config.StatusBenutzer : config.Benutzer,
                Massnahme = config.Massnahme,
                Kommentar = config.Kommentar,
                Sperrgrund = config.Grund,
                Bezeichnung = config.GrundBezeichnung,
                IstGesperrt = -1
            };

            // The row is matched on Mandant, Versandeinheit, BelegJahr and Sperrgrund. Setting the
            // same reason again on the same pallet updates that row and does not add a second one.
            PaletteSperrgrundData.Upsert(conn, trans, sgItem);
        }

        public static void SetSonderfreigabe(IDbConnection conn, IDbTransaction trans, FreigabeCommandItem config)
        {
            if (String.IsNullOrWhiteSpace(config.GrundBezeichnung)) InitBezeichnung(conn, trans, config.Mandant, config);

            // StatusDatum records the moment of writing, while FreigabeDatum takes the command's
            // StatusDatum. StatusBearbeiter is always StatusBenutzer, and FreigabeBearbeiter
            // prefers Benutzer.
            var sfItem = new PaletteSonderFreigabeItem()
            {
                Mandant = config.Mandant,
                Versandeinheit = config.Versandeinheit,
                Belegjahr = config.BelegJahr,
                StatusDatum = DateTime.Now,
                StatusBearbeiter = config.StatusBenutzer,
                FreigabeDatum = config.StatusDatum,
                FreigabeBearbeiter = String.IsNullOrEmpty(config.Benutzer) ? config.StatusBenutzer : config.Benutzer,
                Sonderfreigabe = config.Grund,
                Bezeichnung = config.GrundBezeichnung,
                Aktiv = true
            };

            PaletteSonderFreigabeData.Upsert(conn, trans, sfItem);
        }

    }

    /// <summary>
    /// Inside this namespace, the unqualified name FreigabeCommandItem refers to this subclass, not
    /// to the base type in belnetor.RVB.
    /// </summary>
    public class FreigabeCommandItem : belnetor.RENROZO.FreigabeCommandItem
    {
        /// <summary>
        /// Together with Mandant, these two values identify the pallet that the data classes use in
        /// their where clauses.
        /// </summary>
        public long Versandeinheit { get; set; }
        public short BelegJahr { get; set; }
    }

    public class MassFreigabeCommandItem : FreigabeCommandItem
    {
        /// <summary>
        /// Holds the keys of the pallets a mass release applies to.
        /// </summary>
        public List<PaletteKey> PalettenKeys { get; set; }
    }
}
