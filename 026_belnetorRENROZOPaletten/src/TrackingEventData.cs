/*
 * Writes a queue of tracking events together with the pallet state attached to each. Each event is
 * dequeued, parsed and inserted on its own to get its identity. Its pallet, carriers, positions,
 * charges and serial numbers are then collected in PalettenParametersContainer with that
 * TrackingID and written with one command per table. Inserts run in the caller's transaction, or
 * in a local one that is committed at the end or rolled back on failure.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using belnetor.RENROZO.Paletten;
using belnetor.Shared.Data;

namespace belnetor.RENROZO.Paletten
{
    public static class TrackingEventData
    {
        internal static void InsertEvent(System.Data.IDbConnection conn, System.Data.IDbTransaction trans, TrackingEvent trackingEvent)
        {
            // Appending select SCOPE_IDENTITY() in the same batch returns the identity of this
            // row, and ExecuteScalar<int> converts it to int.
            string sqlInsert = Shared.Data.SqlBuilder.GetSqlInsertString<TrackingEvent>(conn, trans, "abaTrackingEvent") + "; select SCOPE_IDENTITY();";

            trackingEvent.TrackingID = Dapper.SqlMapper.ExecuteScalar<int>(conn, sqlInsert, trackingEvent, trans);
        }

        /// <summary>
        /// Passed as the last argument to GetSqlInsertString for the pallet, position, charge and
        /// serial tracking tables; the carrier insert passes "Aktiv" there instead.
        /// </summary>
        private static readonly string SqlIgnorePropertiesTrackingPal =
            string.Join(",", nameof(PaletteItem.Timestamp), nameof(PaletteItem.LfdNummerInAbfBeleg));

        public static void Insert(System.Data.IDbConnection conn, System.Data.IDbTransaction trans, TrackingQueue trackingQueue)
        {
            var localTransaction = false;
            try
            {
                if (trans == null)
                {
                    trans = conn.BeginTransaction();
                    localTransaction = true;
                }

                PalettenParametersContainer palContainer = new PalettenParametersContainer();

                List<Dapper.CommandDefinition> commands = new List<Dapper.CommandDefinition>();

                // level 1
                // Trackingarbeit
                while (trackingQueue.Count > 0)
                {
                    // Dequeue drains the queue, so events already taken are gone from it even if a
                    // later step throws.
                    var TrackingEvent = trackingQueue.Dequeue();
                    TrackingEvent.Parse();
                    InsertEvent(conn, trans, TrackingEvent);

                    // Gives FromPalette the new TrackingID as the key value for this event's
                    // snapshot rows.
                    Dictionary<string, object> pkmapping = new Dictionary<string, object>
                    {
                        { "TrackingID", TrackingEvent.TrackingID }
                    };
                    palContainer.AddContainer(PalettenParametersContainer.FromPalette(TrackingEvent.Palette, pkmapping));
                }

                //sql statements for massinsert
                if (palContainer.Paletten.Count > 0)
                    commands.Add(new Dapper.CommandDefinition(Shared.Data.SqlBuilder.GetSqlInsertString<PaletteItem>(conn, trans, "abaTrackingPaletten", "TrackingID", SqlIgnorePropertiesTrackingPal), palContainer.Paletten, trans));
                // Each command gets a row list as its parameter, and Dapper runs it once per
                // element. Tables without rows get no command, so an empty queue produces none.
                // The commands run in the order added: pallets, carriers, positions, charges,
                // serial numbers.
                if (palContainer.PalettenLadungstraeger.Count > 0)
                    commands.Add(new Dapper.CommandDefinition(Shared.Data.SqlBuilder.GetSqlInsertString<LadungstraegerItem>(conn, trans, "abaTrackingPalettenLadungstraeger", "TrackingID,Versandeinheit,BelegJahr,AnzahlFaktor,Berechnungsart", "Aktiv"), palContainer.PalettenLadungstraeger, trans));
                if (palContainer.PalPositionen.Count > 0)
                    commands.Add(new Dapper.CommandDefinition(Shared.Data.SqlBuilder.GetSqlInsertString<PalettePosItem>(conn, trans, "abaTrackingPalettenPos", "TrackingID", SqlIgnorePropertiesTrackingPal), palContainer.PalPositionen, trans));
                if (palContainer.PalPositionenChargen.Count > 0)
                    commands.Add(new Dapper.CommandDefinition(Shared.Data.SqlBuilder.GetSqlInsertString<PalettePosChargeItem>(conn, trans, "abaTrackingPalettenPosChargen", "TrackingID", SqlIgnorePropertiesTrackingPal), palContainer.PalPositionenChargen, trans));
                if (palContainer.PalPositionenSerien.Count > 0)
                    commands.Add(new Dapper.CommandDefinition(Shared.Data.SqlBuilder.GetSqlInsertString<PalettePosSerienNummerItem>(conn, trans, "abaTrackingPalettenPosSerienNr", "TrackingID", SqlIgnorePropertiesTrackingPal), palContainer.PalPositionenSerien, trans));

                // execute the statements
                commands.ForEach(c => Dapper.SqlMapper.Execute(conn, c));

                if (localTransaction)
                {
                    trans.Commit();
                    trans.Dispose();
                }

                // Cleared after commit so the finally block rolls back only when an exception left
                // the local transaction uncommitted.
                localTransaction = false;
            }
            catch (Exception)
            {
                throw;
            }
            finally
            {
                if (localTransaction)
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
    }
}
