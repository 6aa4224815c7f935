/*
 * Reads and writes palette positions for shipping units. Save and tracking-insert statements come
 * from SqlBuilder, keyed by client, shipping unit, document year and StId. The readers query one
 * of several position tables (master, sales or purchase document, production feedback, inventory
 * count list, tracking, print job) through DapperIntegration with the readuncommitted hint. Of
 * these, only GetStamm also loads the charges and serial numbers and hands them to the Distribute
 * helpers, which append them to each position's lists. The other readers return positions whose
 * charge and serial lists are left untouched.
 */
using Dapper;
using belnetor.RENROZO.Chargen;
using belnetor.RENROZO.Seriennummern;
using belnetor.Shared.Data;
using System.Data;
using System;
using System.Collections.Generic;
using System.Linq;

namespace belnetor.RENROZO.Paletten
{
    public static class PalettePosData
    {
        /// <summary>
        /// Column names handed to SqlBuilder as read-only when building the save statement.
        /// </summary>
        private static readonly string SqlReadOnlyProperties = "Timestamp";

        internal static string GetStammSaveString(IDbConnection connection, IDbTransaction transaction = null)
        {
            // The save statement identifies a row by Mandant, Versandeinheit, BelegJahr and StId,
            // so a PalettePosItem must carry these values under the same parameter names.
            return SqlBuilder.GetSqlSaveString<PalettePosItem>(connection, transaction, "abaPalettenPos", "Mandant=@Mandant and Versandeinheit=@Versandeinheit and BelegJahr=@BelegJahr and StId=@StId", null, SqlReadOnlyProperties, true);
        }

        internal static string GetTrackingInsertString(IDbConnection connection, IDbTransaction transaction = null)
        {
            // Builds an insert of the same item type into the tracking position table, with
            // "TrackingID" given as the builder's column argument.
            return SqlBuilder.GetSqlInsertString<PalettePosItem>(connection, transaction, "abaTrackingPalettenPos", "TrackingID", null, true);
        }

        internal static void DistributeChargen(PalettePosItemCollection palPositionen, PalettePosChargeItemCollection chargen)
        {
            // Each position receives the charges matching its Versandeinheit, Belegjahr and StID.
            // AddRange appends the same objects without copying, so calling this twice duplicates
            // entries, and the work grows with positions times charges.
            foreach (var palPos in palPositionen)
            {
                palPos.Chargen.AddRange(chargen.Where(c => c.Versandeinheit == palPos.Versandeinheit && c.Belegjahr == palPos.Belegjahr && c.StID == palPos.StID));
            }
        }

        internal static void DistributeChargen(PalettePosItemCollection palPositionen, PalettePosChargeItemCollection chargen, Func<PalettePosChargeItem, bool> predicate)
        {
            foreach (var palPos in palPositionen)
            {
                // The predicate sees only the charge, not the position, so every position receives
                // the same set of matching charges.
                palPos.Chargen.AddRange(chargen.Where(predicate));
            }
        }

        internal static void DistributeSeriennummern(PalettePosItemCollection palPositionen, PalettePosSeriennummerItemCollection serienNrn)
        {
            foreach (var palPos in palPositionen)
            {
                // Serial numbers are matched per position by the same three keys as charges, with
                // the same append-only behaviour.
                palPos.Seriennummern.AddRange(serienNrn.Where(sn => sn.Versandeinheit == palPos.Versandeinheit && sn.Belegjahr == palPos.Belegjahr && sn.StID == palPos.StID));
            }
        }

        internal static void DistributeSeriennummern(PalettePosItemCollection palPositionen, PalettePosSeriennummerItemCollection serienNrn, Func<PalettePosSerienNummerItem, bool> predicate)
        {
            // As with charges, the predicate gives each position the identical filtered set of
            // serial numbers.
            foreach (var palPos in palPositionen)
                palPos.Seriennummern.AddRange(serienNrn.Where(predicate));
        }

        public static PalettePosItemCollection GetStamm(IDbConnection connection, IDbTransaction transaction, short manId, long versandeinheit, short belegJahr)
        {
            // Reads all StId rows of one shipping unit; readuncommitted permits reading
            // uncommitted changes of other transactions.
            var sql = "select * from abaPalettenPos with (readuncommitted) where Mandant = @Mandant and Versandeinheit = @Versandeinheit and BelegJahr = @BelegJahr";
            var param = new { Mandant = manId, Versandeinheit = versandeinheit, BelegJahr = belegJahr };
            var palPositionen = new PalettePosItemCollection();
            palPositionen.AddRange(DapperIntegration.QueryWithUserFields<PalettePosItem>(connection, sql, param, transaction));

            // Charges and serial numbers are loaded with the same key triple, then assigned to
            // positions by StID in the Distribute helpers.
            var chargen = PalettePosChargeData.GetStamm(connection, transaction, manId, versandeinheit, belegJahr);
            DistributeChargen(palPositionen, chargen);

            var seriennrn = PalettePosSeriennummerData.GetStamm(connection, transaction, manId, versandeinheit, belegJahr);
            DistributeSeriennummern(palPositionen, seriennrn);

            return palPositionen;
        }

        public static PalettePosItemCollection GetAbf(IDbConnection connection, IDbTransaction transaction, short manId, int belId, int belPosId, bool vk, long? versandeinheit = null, short? belegJahr = null)
        {
            // vk selects the sales table, otherwise the purchase table; the name comes only from
            // these two literals before it is interpolated into the SQL.
            var tableName = vk ? "abaVKPalettenPos" : "abaEkPalettenPos";
            var sb = $"select * from {tableName} with (readuncommitted) where Mandant=@Mandant and BelId=@BelId and BelPosId=@BelPosId";
            // Only versandeinheit is tested, yet the BelegJahr filter is added with it; a null
            // belegJahr then yields BelegJahr = NULL, which under standard SQL null semantics
            // matches no row.
            if (versandeinheit != null)
                sb += " and Versandeinheit=@Versandeinheit and BelegJahr=@BelegJahr";
            // The parameter object always names every value, including the optional filters that
            // the SQL does not use.
            var param = new { Mandant = manId, Versandeinheit = versandeinheit, BelegJahr = belegJahr, BelId = belId, BelPosId = belPosId };
            var palPositionen = new PalettePosItemCollection();
            palPositionen.AddRange(DapperIntegration.QueryWithUserFields<PalettePosItem>(connection, sb, param, transaction));
            // Unlike GetStamm, the returned positions receive no charges or serial numbers here.
            return palPositionen;
        }

        public static PalettePosItemCollection GetPpsRueckmeldung(IDbConnection connection, IDbTransaction transaction, short manId, int rueckmeldungId, long? versandeinheit = null, short? belegJahr = null)
        {
            var tableName = "abaPpsPalettenPos";
            // Rows are selected by client and production feedback ID; the optional shipping-unit
            // filter works as in GetAbf.
            var sb = $"select * from {tableName} with (readuncommitted) where Mandant=@Mandant and RueckmeldungID=@RueckmeldungID";
            if (versandeinheit != null)
                sb += " and Versandeinheit=@Versandeinheit and BelegJahr=@BelegJahr";
            var param = new { Mandant = manId, Versandeinheit = versandeinheit, BelegJahr = belegJahr, RueckmeldungID = rueckmeldungId };
            var palPositionen = new PalettePosItemCollection();
            palPositionen.AddRange(DapperIntegration.QueryWithUserFields<PalettePosItem>(connection, sb, param, transaction));
            return palPositionen;
        }

        public static PalettePosItemCollection GetInventur(IDbConnection connection, IDbTransaction transaction, short manId, int zaehllisteID, int position, long? versandeinheit = null, short? belegJahr = null)
        {
            var tableName = "abaIVPalettenPos";
            // Rows are selected by client, count list ID and position within that list.
            var sb = $"select * from {tableName} with (readuncommitted) where Mandant=@Mandant and ZaehllisteID=@ZaehllisteID and Position=@Position";
            if (versandeinheit != null)
                sb += " and Versandeinheit=@Versandeinheit and BelegJahr=@BelegJahr";
            var param = new { Mandant = manId, Versandeinheit = versandeinheit, BelegJahr = belegJahr, ZaehllisteID = zaehllisteID, Position = position };
            var palPositionen = new PalettePosItemCollection();
            palPositionen.AddRange(DapperIntegration.QueryWithUserFields<PalettePosItem>(connection, sb, param, transaction));
            return palPositionen;
        }

        public static PalettePosItemCollection GetTracking(IDbConnection connection, IDbTransaction transaction, short manId, int trackingId, long? versandeinheit = null, short? belegJahr = null)
        {
            var tableName = "abaTrackingPalettenPos";
            // Rows are selected by client and tracking ID in the table that the tracking insert
            // statement writes.
            var sb = $"select * from {tableName} with (readuncommitted) where Mandant=@Mandant and TrackingId=@TrackingId";
            if (versandeinheit != null)
                sb += " and Versandeinheit=@Versandeinheit and BelegJahr=@BelegJahr";
            var param = new { Mandant = manId, Versandeinheit = versandeinheit, BelegJahr = belegJahr, TrackingId = trackingId };
            var palPositionen = new PalettePosItemCollection();
            palPositionen.AddRange(DapperIntegration.QueryWithUserFields<PalettePosItem>(connection, sb, param, transaction));
            return palPositionen;
        }

        public static PalettePosItemCollection GetPrint(IDbConnection connection, IDbTransaction transaction, short manId, int druckJobId, long? versandeinheit = null, short? belegJahr = null)
        {
            var tableName = "abaDruckPalettenPos";
            // Rows are selected by client and print job ID; as with the other readers, there is no
            // ordering, so the row order is whatever the database returns.
            var sb = $"select * from {tableName} with (readuncommitted) where Mandant=@Mandant and DruckJobId=@DruckJobId";
            if (versandeinheit != null)
                sb += " and Versandeinheit=@Versandeinheit and BelegJahr=@BelegJahr";
            var param = new { Mandant = manId, Versandeinheit = versandeinheit, BelegJahr = belegJahr, DruckJobId = druckJobId };
            var palPositionen = new PalettePosItemCollection();
            palPositionen.AddRange(DapperIntegration.QueryWithUserFields<PalettePosItem>(connection, sb, param, transaction));
            return palPositionen;
        }
    }
}
