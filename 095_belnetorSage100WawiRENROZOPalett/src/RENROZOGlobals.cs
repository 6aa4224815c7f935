/*
 * Reads the storage mode of a storage bin and changes the release status of pallets: free, locked,
 * reserved for sale or special release. A batch command first saves the batch's own status. It
 * then fans out to all pallets that contain the batch through a mass command, which updates each
 * pallet without running the pallet manager and runs it once at the end. Each pallet change clears
 * special releases and lock reasons as the new status needs, hands the resulting status to TrySet
 * and then runs the pallet manager unless told not to. The public entry points take their
 * connection and transaction from the client's main device.
 */
using belnetor.RENROZO.Paletten;
using belnetor.Sage100.Integration.Data;
using belnetor.Shared;
using Dapper;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Engine;
using System.Linq;
using Chargen = belnetor.RENROZO.Chargen;
using FreigabeStatusCommand = belnetor.RENROZO.FreigabeStatusCommand;

namespace belnetor.Sage100.Wawi.RENROZO.Paletten
{
    internal class LagerplatzConfigData
    {
        /// <summary>
        /// Returns the USER_LagerModus of the storage location that holds the bin. It defaults to
        /// ArtikelNve when no row matches the client and bin id. The readuncommitted hints read
        /// without shared locks and can see uncommitted rows.
        /// </summary>
        public static LagerModus Get(Mandant man, int platzId)
        {
            var conn = man.MainDevice;

            const string sql =
                "select lp.Lagerkennung, lo.USER_LagerModus " +
                "from ELBELORLagerplaetze lp with (readuncommitted) " +
                "inner join ELBELORLagerorte lo with (readuncommitted) " +
                "on lp.Mandant = lo.mandant " +
                "and lp.Lagerkennung = lo.Lagerkennung " +
                "where lp.Mandant = @Mandant and lp.PlatzID = @PlatzId";

            LagerModus lagerModus = LagerModus.ArtikelNve;

            using (var rdr = conn.ExecuteReader(sql, new { Mandant = (short)man.Id, PlatzId = platzId }))
            {
                if (rdr.Read())
                    lagerModus = (LagerModus)ConversionHelper.ToInt32(rdr["USER_LagerModus"]);
            }

            return lagerModus;
        }
    }

    public partial class FreigabeManager
    {
        public PalettenManager PalettenManager { get; private set; }

        public Mandant Mandant { get; private set; }

        /// <summary>
        /// Each FreigabeManager owns its own PalettenManager with a default BehaviorConfig. All
        /// pallet loads and the Execute calls below go through it.
        /// </summary>
        public FreigabeManager(Mandant man)
        {
            Mandant = man;
            this.PalettenManager = new PalettenManager(Mandant, new BehaviorConfig());
        }


        /// <summary>
        /// Loads the pallet master record by shipping unit and document year and passes it to
        /// TrySet.
        /// </summary>
        private FreigabeStatus TrySetFreigabeStatus(long versandeinheit, short belegjahr, string benutzer, FreigabeStatus freigabeStatus, bool requeryNewStatus)
        {
            PaletteItem palette = this.PalettenManager.GetPaletteStamm(versandeinheit, belegjahr);

            return this.TrySet(palette, benutzer, freigabeStatus, requeryNewStatus);
        }

        /// <summary>
        /// Reloads by key instead of using the given instance, so TrySet works on the item the
        /// PalettenManager returns for that key.
        /// </summary>
        private FreigabeStatus TrySetFreigabeStatus(PaletteItem palette, string benutzer, FreigabeStatus freigabeStatus, bool requeryNewStatus)
        {
            PaletteItem pal = this.PalettenManager.GetPaletteStamm(palette.Versandeinheit, palette.Belegjahr);

            return this.TrySet(pal, benutzer, freigabeStatus, requeryNewStatus);
        }

        /// <summary>
        /// Copies the batch command's status fields into a pallet mass command keyed by palKey.
        /// PalettenKeys starts empty for the caller to fill.
        /// </summary>
        public MassFreigabeCommandItem GetPaletteComandFromChargeCommand(Chargen.FreigabeCommandItem command, PaletteKey palKey)
        {
            MassFreigabeCommandItem pCommand = new MassFreigabeCommandItem();
            pCommand.Mandant = command.Mandant;
            pCommand.Versandeinheit = palKey.Versandeinheit;
            pCommand.BelegJahr = palKey.Belegjahr;
            pCommand.Benutzer = command.Benutzer;
            pCommand.Kommentar = command.Kommentar;
            pCommand.FreigabeStatusNeu = command.FreigabeStatusNeu;
            pCommand.Grund = command.Grund;
            pCommand.GrundBezeichnung = command.GrundBezeichnung;
            pCommand.Massnahme = command.Massnahme;
            pCommand.Rekursiv = command.Rekursiv;
            pCommand.StatusBenutzer = command.StatusBenutzer;
            pCommand.StatusDatum = command.StatusDatum;
            pCommand.PalettenKeys = new System.Collections.Generic.List<PaletteKey>();

            return pCommand;
        }

        /// <summary>
        /// The batch status is written first, then the same change is applied to each pallet found
        /// with that article, variant and batch. The 0/0 key is only a starting value that
        /// SetMassFreigabeStatus overwrites for each pallet.
        /// </summary>
        public void SetFreigabeStatus(Chargen.FreigabeCommandItem command)
        {
            System.Data.IDbConnection conn = Mandant.MainDevice.RealConnection();
            System.Data.IDbTransaction trans = Mandant.MainDevice.RealTransaction();

            Chargen.FreigabeStatusData.SetFreigabeStatus(conn, trans, command);

            // Charge in allen verwendeten Paletten, unabhängig von der Freigabe der Chargue im Mandanten!
            System.Collections.Generic.IEnumerable<PaletteKey> paletteKeys = PaletteData.GetPalettenWithCharge(conn, trans, command.Mandant, command.Artikelnummer, command.AuspraegungId, command.Charge, true);

            MassFreigabeCommandItem pCommand = this.GetPaletteComandFromChargeCommand(command, new PaletteKey { Versandeinheit = 0, Belegjahr = 0 });
            pCommand.PalettenKeys = paletteKeys.ToList();

            this.SetMassFreigabeStatus(conn, trans, pCommand);
        }

        /// <summary>
        /// Single-pallet path; the private overload runs with execute defaulting to true.
        /// </summary>
        public void SetFreigabeStatus(FreigabeCommandItem command)
        {
            System.Data.IDbConnection conn = Mandant.MainDevice.RealConnection();
            System.Data.IDbTransaction trans = Mandant.MainDevice.RealTransaction();

            this.SetFreigabeStatus(conn, trans, command);
        }

        /// <summary>
        /// Null keys count as an empty list. The command object is changed in place, so afterwards
        /// Versandeinheit and BelegJahr hold the last key. Execute runs once, even for an empty
        /// list.
        /// </summary>
        public void SetMassFreigabeStatus(System.Data.IDbConnection conn, System.Data.IDbTransaction trans, MassFreigabeCommandItem command)
        {
            if (command.PalettenKeys == null)
                command.PalettenKeys = new System.Collections.Generic.List<PaletteKey>();

            foreach (PaletteKey p in command.PalettenKeys)
            {
                command.Versandeinheit = p.Versandeinheit;
                command.BelegJahr = p.Belegjahr;

                this.SetFreigabeStatus(conn, trans, command, false);
            }

            this.PalettenManager.Execute();
        }

        /// <summary>
        /// Maps the requested status to resets and a resulting status. Example: Sperren clears
        /// special releases, writes the command's lock reason and yields Gesperrt. A value matching
        /// no case leaves Unbekannt and resets nothing.
        /// </summary>
        private FreigabeStatus SetFreigabeStatus(System.Data.IDbConnection conn, System.Data.IDbTransaction trans, FreigabeCommandItem command, bool execute = true)
        {
            FreigabeStatus freigabestatus = FreigabeStatus.Unbekannt;

            switch (command.FreigabeStatusNeu)
            {
                case FreigabeStatusCommand.FreigabeUndefiniert:
                case FreigabeStatusCommand.Freigeben:
                    {
                        // FreigabeUndefiniert is handled like Freigeben: both clear all special
                        // releases and lock reasons.
                        PaletteSonderFreigabeData.ResetAllSonderfreigaben(conn, trans, command.Mandant, command.Versandeinheit, command.BelegJahr, command.Benutzer);
                        PaletteSperrgrundData.ResetAllSperrgruende(conn, trans, command.Mandant, command.Versandeinheit, command.BelegJahr, command.Benutzer);

                        freigabestatus = FreigabeStatus.Frei;
                    }
                    break;
                case FreigabeStatusCommand.Sperren:
                    {
                        PaletteSonderFreigabeData.ResetAllSonderfreigaben(conn, trans, command.Mandant, command.Versandeinheit, command.BelegJahr, command.Benutzer);
                        FreigabeStatusData.SetSperrgrund(conn, trans, command);

                        freigabestatus = FreigabeStatus.Gesperrt;
                    }
                    break;
                case FreigabeStatusCommand.Vormerken:
                    {
                        PaletteSonderFreigabeData.ResetAllSonderfreigaben(conn, trans, command.Mandant, command.Versandeinheit, command.BelegJahr, command.Benutzer);
                        PaletteSperrgrundData.ResetAllSperrgruende(conn, trans, command.Mandant, command.Versandeinheit, command.BelegJahr, command.Benutzer);

                        freigabestatus = FreigabeStatus.VorgemerktVerkauf;
                    }
                    break;
                case FreigabeStatusCommand.Sonderfreigabe:
                    {
                        // Lock reasons are cleared before the special release is written, so the
                        // pallet ends up without lock reasons.
                        PaletteSperrgrundData.ResetAllSperrgruende(conn, trans, command.Mandant, command.Versandeinheit, command.BelegJahr, command.Benutzer);
                        FreigabeStatusData.SetSonderfreigabe(conn, trans, command);

                        freigabestatus = FreigabeStatus.Sonderfreigabe;
                    }
                    break;
                case FreigabeStatusCommand.ResetSonderfreigabe:
                    {
                        PaletteSonderFreigabeData.ResetAllSonderfreigaben(conn, trans, command.Mandant, command.Versandeinheit, command.BelegJahr, command.Benutzer);

                        // Without its special releases the pallet is locked again; with requery TrySet
                        // works the status out anew.
                        freigabestatus = FreigabeStatus.Gesperrt;
                    }
                    break;
                case FreigabeStatusCommand.ResetSperrgrund:
                    {
                        // Only the reason in command.Grund is removed; any other lock reasons on
                        // the pallet stay.
                        PaletteSperrgrundData.ResetSperrgruende(conn, trans, command.Mandant, command.Versandeinheit, command.BelegJahr, new[] { command.Grund }, command.Benutzer);

                        freigabestatus = FreigabeStatus.Gesperrt;
                    }
                    break;
            }

            // The status change is recorded for StatusBenutzer, while the resets above are logged
            // under Benutzer. The status TrySet returns is not used here.
            TrySetFreigabeStatus(command.Versandeinheit, command.BelegJahr, command.StatusBenutzer, freigabestatus, command.ReQueryNewStatus);

            // Bei einem Sperrgrund in der Einheit wird jener gewählte Grund zugewiesen
            if (command.FreigabeStatusNeu == FreigabeStatusCommand.Sperren)
                this.PalettenManager.GetPaletteStamm(command.Versandeinheit, command.BelegJahr).Sperrgrund = (short)command.Grund;

            // The mass path passes false so the pallet manager runs once after all pallets instead
            // of once per pallet.
            if (execute)
                this.PalettenManager.Execute();


            // Returns the status chosen in the switch, not the result of TrySet.
            return freigabestatus;
        }
    }
}
