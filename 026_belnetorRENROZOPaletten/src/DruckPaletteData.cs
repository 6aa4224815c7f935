/*
 * Saves and reloads the pallet data of one print job across five tables: pallets, load carriers,
 * positions, batches and serial numbers. Insert flattens each pallet's position tree, gathers one
 * parameter set per row for each table, and runs one insert per non-empty table inside a
 * transaction, using its own transaction when none is passed. LoadDruckPaletten queries each table
 * by Mandant and DruckJobId, attaches carriers and top-level positions to pallets by ID, and
 * rebuilds nested positions through ReferenzStID. InitVerfallsdatum is independent and fills batch
 * expiry dates before saving or printing.
 */
#region Using Directives

using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using belnetor.RENROZO.Seriennummern;
using belnetor.Shared.Data;
using DapperEntity = belnetor.Data.DapperEntity;
using Dapper;

#endregion Using Directives

namespace belnetor.RENROZO.Paletten
{
    public static class DruckPaletteData
    {
        /// <summary>
        /// Returns the insert statement SqlBuilder generates for DruckPaletteItem on
        /// abaDruckPaletten, without the extra arguments Insert passes for the same table.
        /// </summary>
        static string GetStammSaveString(IDbConnection connection, IDbTransaction transaction = null)
        {
            return SqlBuilder.GetSqlInsertString<DruckPaletteItem>(connection, transaction, "abaDruckPaletten");
        }

        /// <summary>
        /// Sets the expiry date on every batch of every position, sub-positions included via
        /// ToFlatList, querying the database once per distinct article, variant and batch
        /// combination across all given pallets.
        /// </summary>
        public static void InitVerfallsdatum(IDbConnection conn, IDbTransaction trans, short manId, List<DruckPaletteItem> paletten)
        {
            var chargenVerfalldatum = new Dictionary<string, DateTime?>();

            foreach (var palette in paletten)
            {
                foreach (var pos in palette.Positionen.ToFlatList())
                {
                    foreach (var charge in pos.Chargen)
                    {
                        // For example, article 4711, variant 2 and batch "A" give the key
                        // "4711_2_A"; if the same batch appears on three pallets, only the first
                        // occurrence triggers a query.
                        var key = string.Format("{0}_{1}_{2}", pos.Artikelnummer, pos.AuspraegungID, charge.Charge);
                        // ContainsKey rather than a value check means a null expiry date is cached
                        // too, so a batch without a date is not looked up again. A null variant is
                        // passed to the lookup as 0.
                        if (!chargenVerfalldatum.ContainsKey(key))
                            chargenVerfalldatum.Add(key, ChargeData.GetVerfallsdatum(conn, trans, manId, pos.Artikelnummer,
                                pos.AuspraegungID.GetValueOrDefault(), charge.Charge));

                        // Runs for cached and fresh keys alike, so every batch gets a value even
                        // when its date came from an earlier pallet.
                        charge.SetVerfallsdatum(chargenVerfalldatum[key]);
                    }
                }
            }
        }

        /// <summary>
        /// Inserts a pallet print.
        /// </summary>
        /// <remarks>
        /// Attention: This method inserts a list of palettes related to the same printjob!
        /// Caller has to take care to call this method just once per printjob!
        /// </remarks>
        public static void Insert(
            IDbConnection conn,
            IDbTransaction trans,
            int connId,
            short manId,
            List<DruckPaletteItem> paletten,
            DruckJobItem druckJob)

        {
            var commands = new List<CommandDefinition>();
            // A job with Id 0 is inserted first, with the transaction the caller passed and before
            // this method starts its own, so that druckJob.Id is set when the pallets read it
            // below.
            if (druckJob.Id == 0)
                DruckJobData.Insert(conn, trans, druckJob);

            // One list per target table. Dapper runs a command once for each element when the
            // parameter is a list, so each entry becomes one inserted row.
            var palettenLst = new List<DynamicParameters>();
            var ladungstraegerLst = new List<DynamicParameters>();
            var positionenLst = new List<DynamicParameters>();
            var chargenLst = new List<DynamicParameters>();
            var serienummerLst = new List<DynamicParameters>();

            // Records whether this method owns the transaction. Only an owned transaction is
            // committed, rolled back or disposed here; a caller's transaction is left to the
            // caller.
            bool startedTransaction = false;
            try
            {
                if (trans == null)
                {
                    trans = conn.BeginTransaction();
                    startedTransaction = true;
                }

                foreach (var palette in paletten)
                {
                    palette.Mandant = manId;
                    // GetNextId is called once per pallet, so pallet numbering within the job
                    // follows the order of the list.
                    palette.SetDruckProperties(druckJob.Id, connId, druckJob.GetNextId());
                    // Calculate and UpdateKeys run before the parameters are captured, so the
                    // stored rows hold the computed values and keys rather than the state the
                    // caller passed in.
                    palette.Calculate(true);
                    palette.UpdateKeys();
                    // Main Table
                    palettenLst.Add(((DapperEntity)palette).GetDynamicParameters());

                    // Versandeinheiten
                    positionenLst.AddRange(palette.Positionen.ToFlatList().Select(p => ((DapperEntity)p).GetDynamicParameters()));

                    // Each carrier row is built from the carrier object plus DruckJobId, ConnID
                    // and ID taken from its pallet. These are the columns LoadDruckPaletten later
                    // uses to assign carriers back to pallets.
                    foreach (var ladungstraeger in palette.LadungstraegerCol)
                    {
                        var iParams = new DynamicParameters(ladungstraeger);
                        iParams.Add("DruckJobId", palette.DruckJobId);
                        iParams.Add("ConnID", palette.ConnID);
                        iParams.Add("ID", palette.ID);
                        ladungstraegerLst.Add(iParams);
                    }

                    // Pro Palette die Artikel und Chargen hinzufügen
                    foreach (var pos in palette.Positionen.ToFlatList())
                    {
                        // Batches and serial numbers come from the flattened list, so those of
                        // nested sub-positions are saved as well as top-level ones.
                        chargenLst.AddRange(pos.Chargen.Select(c => ((DapperEntity)c).GetDynamicParameters()));
                        serienummerLst.AddRange(pos.Seriennummern.Select(s => ((DapperEntity)s).GetDynamicParameters()));
                    }
                }

                // Commands are added only for tables that have rows, in the order pallets,
                // carriers, positions, batches, serial numbers. They are executed in that same
                // order.
                if (palettenLst.Count > 0)
                    commands.Add(new CommandDefinition(SqlBuilder.GetSqlInsertString<DruckPaletteItem>(conn, trans, "abaDruckPaletten", null, "GUID,Timestamp", true), palettenLst, trans));

                // Unlike the other tables, carriers pass an explicit column list along with the
                // excluded columns Aktiv and Timestamp.
                if (ladungstraegerLst.Count > 0)
                    commands.Add(new CommandDefinition(SqlBuilder.GetSqlInsertString<LadungstraegerItem>(conn, trans, "abaDruckPalettenLadungstraeger", "DruckJobId, ConnID, ID,Versandeinheit,BelegJahr,AnzahlFaktor,Berechnungsart", "Aktiv,Timestamp", true), ladungstraegerLst, trans));

                if (positionenLst.Count > 0)
                    commands.Add(new CommandDefinition(SqlBuilder.GetSqlInsertString<DruckPalettePosItem>(conn, trans, "abaDruckPalettenPos", null, "UrsprungsStID,Timestamp", true), positionenLst, trans));

                if (chargenLst.Count > 0)
                    commands.Add(new CommandDefinition(SqlBuilder.GetSqlInsertString<DruckPalettePosChargeItem>(conn, trans, "abaDruckPalettenPosChargen", null, "Timestamp", true), chargenLst, trans));

                if (serienummerLst.Count > 0)
                    commands.Add(new CommandDefinition(SqlBuilder.GetSqlInsertString<DruckPalettePosSerienNrItem>(conn, trans, "abaDruckPalettenPosSerienNr", null, "Timestamp", true), serienummerLst, trans));

                // Speichere alles in die DB
                commands.ForEach(c => conn.Execute(c));

                // The flag is cleared only after a successful Commit. If Commit throws, the
                // finally block still sees true and rolls back.
                if (startedTransaction)
                {
                    trans.Commit();
                    trans.Dispose();
                }
                startedTransaction = false;
            }
            catch (Exception)
            {
                // Rethrows unchanged. Cleanup is done by the finally block, not here.
                throw;
            }
            finally
            {
                // The inner try/finally disposes the owned transaction even when Rollback itself
                // throws.
                if (startedTransaction)
                {
                    try
                    {
                        trans.Rollback();
                    }
                    finally
                    {
                        trans.Dispose();
                    }
                }
            }
        }

        /// <summary>
        /// Liest die Druck für ein bestimmtes DruckJob.
        /// </summary>
        public static IEnumerable<DruckPaletteItem> LoadDruckPaletten(
            IDbConnection connection, IDbTransaction transaction,
            short manId, int druckJobId)
        {
            try
            {
                //-------------------------------------------------------------
                // Palettensatz
                var ret = GetDruckPaletten(connection, transaction, manId, druckJobId).ToList();

                // With no pallet rows for the job, the empty list is returned without querying the
                // four dependent tables.
                if (!ret.Any())
                    return ret;

                //-------------------------------------------------------------
                // Ladungsträger
                var ladungstraeger = GetDruckPalettenLadungstraeger(connection, transaction, manId, druckJobId).ToList();

                //-------------------------------------------------------------
                // Positionen aus Stückliste
                var positionen = GetDruckPalettenPos(connection, transaction, manId, druckJobId).ToList();

                //-------------------------------------------------------------
                // Chargen
                var chargen = GetDruckPalettenPosChargen(connection, transaction, manId, druckJobId).ToList();

                //-------------------------------------------------------------
                // Seriennummern
                var seriennummern = GetDruckPalettenPosSerienNr(connection, transaction, manId, druckJobId).ToList();

                // Distribute Ladungstraeger, Palettenpositionen and Charges to Paletten
                foreach (var druckPal in ret.ToList())
                {
                    // Get Ladungstraeger
                    druckPal.LadungstraegerCol.AddRange(ladungstraeger.Where(p => p.ID == druckPal.ID));

                    // Get Positionen
                    druckPal.Positionen.AddRange(positionen.Where(p => p.ID == druckPal.ID && p.ReferenzStID.GetValueOrDefault() == 0));

                    // Only rows with ReferenzStID null or 0 were added as top-level positions.
                    // Deeper levels are attached by DistributeSubPositionen.
                    foreach (var palettePos in druckPal.Positionen)
                    {
                        // Positions come from the loaded DruckPalettePosItem list, so the cast
                        // normally succeeds. The lookup by job, pallet, StID and ReferenzStID is
                        // the fallback. Only this pallet's positions, batches and serial numbers
                        // are passed on for the recursion.
                        var pp = palettePos as DruckPalettePosItem ?? positionen.FirstOrDefault(
                                p => p.DruckJobId == druckPal.DruckJobId && p.ID == druckPal.ID && p.StID == palettePos.StID && p.ReferenzStID.GetValueOrDefault() == palettePos.ReferenzStID.GetValueOrDefault());

                        // Distribute subpositions
                        DistributeSubPositionen(pp, positionen.Where(p => p.DruckJobId == druckPal.DruckJobId && p.ID == druckPal.ID).ToList(), chargen.Where(p => p.DruckJobId == druckPal.DruckJobId && p.ID == druckPal.ID).ToList(), seriennummern.Where(p => p.DruckJobId == druckPal.DruckJobId && p.ID == druckPal.ID).ToList());

                        // Charges
                        palettePos.Chargen.AddRange(chargen.Where(p => p.ID == druckPal.ID && p.StID == palettePos.StID));

                        // Seriennummern
                        palettePos.Seriennummern.AddRange(seriennummern.Where(p => p.ID == druckPal.ID && p.StID == palettePos.StID));
                    }
                }

                // Each pallet now holds its carriers, its top-level positions with their batches
                // and serial numbers, and the nested sub-positions below them.
                return ret;
            }
            catch (Exception)
            {
                // Rethrows unchanged. No transaction is owned by this method, so there is nothing
                // to clean up.
                throw;
            }
        }

        /// <summary>
        /// Attaches as children the rows of the same job, pallet, Versandeinheit and Belegjahr
        /// whose ReferenzStID equals the parent's StID, then recurses into each child. For example,
        /// StID 10 at top level, 11 referencing 10 and 12 referencing 11 give 10 → 11 → 12.
        /// Recursion stops at a position no row references.
        /// </summary>
        private static void DistributeSubPositionen(DruckPalettePosItem palPos, IList<DruckPalettePosItem> positionen, IList<DruckPalettePosChargeItem> posChargen, IList<DruckPalettePosSerienNrItem> posSerienNr)
        {
            foreach (var pp in positionen.Where(p => p.DruckJobId == palPos.DruckJobId && p.ID == palPos.ID
                    && p.Versandeinheit == palPos.Versandeinheit && p.Belegjahr == palPos.Belegjahr
                    && p.ReferenzStID.GetValueOrDefault() == palPos.StID))
            {
                // Children take the parent's ParentPalette, so every level of the tree points to
                // the same pallet.
                pp.ParentPalette = palPos.ParentPalette;
                palPos.SubPositionen.Add(pp);

                // Batches and serial numbers are matched per child by job, pallet and StID, as is
                // done for top-level positions in LoadDruckPaletten.
                pp.Chargen.AddRange(posChargen.Where(p => p.DruckJobId == pp.DruckJobId && p.ID == pp.ID && p.StID == pp.StID));
                pp.Seriennummern.AddRange(posSerienNr.Where(p => p.DruckJobId == pp.DruckJobId && p.ID == pp.ID && p.StID == pp.StID));
                DistributeSubPositionen(pp, positionen, posChargen, posSerienNr);
            }
        }

        private static IEnumerable<DruckPaletteItem> GetDruckPaletten(IDbConnection connection, IDbTransaction transaction, short manId, int druckJobId)
        {
            // The property names of the anonymous parameter object bind to @Mandant and
            // @DruckJobId. The four queries below use the same filter.
            const string where = "Mandant = @Mandant AND DruckJobId = @DruckJobId";

            var sql = SqlBuilder.GetSqlSelectString<DruckPaletteItem>(connection, transaction, "abaDruckPaletten", where: where);
            var parameters = new { Mandant = manId, DruckJobId = druckJobId };
            var ret = DapperIntegration.QueryWithUserFields<DruckPaletteItem>(connection, sql, parameters, transaction, true);
            return ret;
        }

        private static IEnumerable<DruckPaletteLadungstraegerItem> GetDruckPalettenLadungstraeger(IDbConnection connection, IDbTransaction transaction, short manId, int druckJobId)
        {
            const string where = "Mandant = @Mandant AND DruckJobId = @DruckJobId";

            // Ordering by Aktiv fixes the order in which carriers are appended to each pallet's
            // LadungstraegerCol.
            var sql = SqlBuilder.GetSqlSelectString<DruckPaletteLadungstraegerItem>(connection, transaction, "abaDruckPalettenLadungstraeger", where: where, orderBy: "Aktiv");
            var parameters = new { Mandant = manId, DruckJobId = druckJobId };
            var ret = DapperIntegration.QueryWithUserFields<DruckPaletteLadungstraegerItem>(connection, sql, parameters, transaction, true);
            return ret;
        }

        private static IEnumerable<DruckPalettePosItem> GetDruckPalettenPos(IDbConnection connection, IDbTransaction transaction, short manId, int druckJobId)
        {
            const string where = "Mandant = @Mandant AND DruckJobId = @DruckJobId";

            // Returns top-level and nested positions together. The tree is separated later using
            // ReferenzStID.
            var sql = SqlBuilder.GetSqlSelectString<DruckPalettePosItem>(connection, transaction, "abaDruckPalettenPos", where: where);
            var parameters = new { Mandant = manId, DruckJobId = druckJobId };
            var ret = DapperIntegration.QueryWithUserFields<DruckPalettePosItem>(connection, sql, parameters, transaction, true);
            return ret;
        }

        private static IEnumerable<DruckPalettePosChargeItem> GetDruckPalettenPosChargen(IDbConnection connection, IDbTransaction transaction, short manId, int druckJobId)
        {
            const string where = "Mandant = @Mandant AND DruckJobId = @DruckJobId";

            // Batches of all positions in the job are returned at once and assigned to positions
            // by ID and StID in memory.
            var sql = SqlBuilder.GetSqlSelectString<DruckPalettePosChargeItem>(connection, transaction, "abaDruckPalettenPosChargen", where: where);
            var parameters = new { Mandant = manId, DruckJobId = druckJobId };
            var ret = DapperIntegration.QueryWithUserFields<DruckPalettePosChargeItem>(connection, sql, parameters, transaction, true);
            return ret;
        }

        private static IEnumerable<DruckPalettePosSerienNrItem> GetDruckPalettenPosSerienNr(IDbConnection connection, IDbTransaction transaction, short manId, int druckJobId)
        {
            const string where = "Mandant = @Mandant AND DruckJobId = @DruckJobId";

            // Serial numbers are also loaded for the whole job and assigned to positions by ID and
            // StID.
            var sql = SqlBuilder.GetSqlSelectString<DruckPalettePosSerienNrItem>(connection, transaction, "abaDruckPalettenPosSerienNr", where: where);
            var parameters = new { Mandant = manId, DruckJobId = druckJobId };
            var ret = DapperIntegration.QueryWithUserFields<DruckPalettePosSerienNrItem>(connection, sql, parameters, transaction, true);
            return ret;
        }
    }
}
