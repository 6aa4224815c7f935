// Own missing logic of 026 for 095 and 072: a copy of pallets (head, positions, batches, serial numbers, load carriers)
// kept beside a stock posting or a count list line in the table set {prefix}Paletten, {prefix}PalettenPos, ...,
// under the key columns of that record.
using System.Collections.Generic;
using System.Data;
using System.Linq;
using belnetor.Shared.Data;
using Dapper;

namespace belnetor.RENROZO.Paletten
{
    /// <summary>
    /// Every statement is filtered by Mandant plus the caller's key columns, so one prefixed table
    /// set can hold pallet copies for many records side by side.
    /// </summary>
    internal static class PaletteSnapshotData
    {
        /// <summary>
        /// Child tables come first and the pallet heads last, and Delete walks this array in order,
        /// so rows below a head are removed before the head.
        /// </summary>
        private static readonly string[] Tables = { "PalettenLadungstraeger", "PalettenPosSerienNr", "PalettenPosChargen", "PalettenPos", "Paletten" };

        private static string Where(IDictionary<string, object> keys) =>
            "Mandant = @Mandant" + string.Concat(keys.Keys.Select(k => $" and {k} = @{k}"));

        /// <summary>
        /// Parameter names match the Where text: Mandant first, then one parameter per key carrying
        /// its value.
        /// </summary>
        private static DynamicParameters Param(short manId, IDictionary<string, object> keys)
        {
            var param = new DynamicParameters();
            param.Add("Mandant", manId);
            foreach (var k in keys) param.Add(k.Key, k.Value);
            return param;
        }

        /// <summary>
        /// Loads heads, flat positions, batches, serial numbers and load carriers with one query
        /// per table under the same filter, then rebuilds each pallet's position tree in memory.
        /// </summary>
        public static PaletteItemCollection Get(IDbConnection conn, IDbTransaction trans, short manId, string prefix, IDictionary<string, object> keys)
        {
            var where = Where(keys);
            var param = Param(manId, keys);
            var paletten = new PaletteItemCollection();
            paletten.AddRange(DapperIntegration.QueryWithUserFields<PaletteItem>(conn, $"select * from {prefix}Paletten where {where}", param, trans));

            var positionen = new PalettePosItemCollection();
            positionen.AddRange(DapperIntegration.QueryWithUserFields<PalettePosItem>(conn, $"select * from {prefix}PalettenPos where {where}", param, trans));
            var chargen = new PalettePosChargeItemCollection();
            chargen.AddRange(conn.Query<PalettePosChargeItem>($"select * from {prefix}PalettenPosChargen where {where}", param, trans));
            var serien = new PalettePosSeriennummerItemCollection();
            serien.AddRange(conn.Query<PalettePosSerienNummerItem>($"select * from {prefix}PalettenPosSerienNr where {where}", param, trans));
            // Batches and serial numbers are attached to the flat positions before the tree is
            // built, so each position already carries them when it is placed.
            PalettePosData.DistributeChargen(positionen, chargen);
            PalettePosData.DistributeSeriennummern(positionen, serien);
            var lts = conn.Query<LadungstraegerItem>($"select * from {prefix}PalettenLadungstraeger where {where}", param, trans).ToList();

            foreach (var palette in paletten)
            {
                // Positions are matched to a pallet by shipping unit and document year, because
                // the record keys alone can return the positions of several pallets.
                var palPositionen = positionen.Where(p => p.Versandeinheit == palette.Versandeinheit && p.Belegjahr == palette.Belegjahr).ToList();
                foreach (var pos in palPositionen)
                {
                    pos.ParentPalette = palette;
                    // A ReferenzStID of null or 0 makes a top-level position. Otherwise the
                    // position goes under the position with that StID on the same pallet. If no
                    // such position exists, it falls back to top level, so the order of rows does
                    // not matter.
                    var parent = pos.ReferenzStID.GetValueOrDefault() == 0 ? null : palPositionen.Find(p => p.StID == pos.ReferenzStID);
                    if (parent != null) parent.SubPositionen.Add(pos);
                    else palette.Positionen.Add(pos);
                }
                palette.LadungstraegerCol.AddRange(lts.Where(l => l.Versandeinheit == palette.Versandeinheit && l.BelegJahr == palette.Belegjahr));
                // A pallet is marked Loaded only after its positions and load carriers are
                // attached.
                palette.EntityStatus = EntityStatus.Loaded;
            }
            return paletten;
        }

        /// <summary>
        /// Inserts each pallet head, then every position of its flattened tree with that position's
        /// batches and serial numbers, then its load carriers. Every row gets Mandant and the
        /// record key values added as parameters.
        /// </summary>
        public static void Insert(IDbConnection conn, IDbTransaction trans, short manId, string prefix, IDictionary<string, object> keys, IEnumerable<PaletteItem> paletten)
        {
            var keyColumns = string.Join(",", keys.Keys);
            foreach (var palette in paletten)
            {
                Execute(conn, trans, SqlBuilder.GetSqlInsertString<PaletteItem>(conn, trans, prefix + "Paletten", keyColumns, "Timestamp"), palette, manId, keys);
                foreach (var pos in palette.Positionen.ToFlatList())
                {
                    Execute(conn, trans, SqlBuilder.GetSqlInsertString<PalettePosItem>(conn, trans, prefix + "PalettenPos", keyColumns, "Timestamp"), pos, manId, keys);
                    foreach (var charge in pos.Chargen)
                        Execute(conn, trans, SqlBuilder.GetSqlInsertString<PalettePosChargeItem>(conn, trans, prefix + "PalettenPosChargen", keyColumns, "Timestamp"), charge, manId, keys);
                    foreach (var sn in pos.Seriennummern)
                        Execute(conn, trans, SqlBuilder.GetSqlInsertString<PalettePosSerienNummerItem>(conn, trans, prefix + "PalettenPosSerienNr", keyColumns, "Timestamp"), sn, manId, keys);
                }
                foreach (var lt in palette.LadungstraegerCol)
                    Execute(conn, trans, SqlBuilder.GetSqlInsertString<LadungstraegerItem>(conn, trans, prefix + "PalettenLadungstraeger", keyColumns + ",Versandeinheit,BelegJahr,AnzahlFaktor,Berechnungsart", "Aktiv,Timestamp"), lt, manId, keys);
            }
        }

        /// <summary>
        /// Starts from the entity's own parameters and adds Mandant and the record keys, whose
        /// names match the key column names given to the insert string.
        /// </summary>
        private static void Execute(IDbConnection conn, IDbTransaction trans, string sql, belnetor.Data.DapperEntity entity, short manId, IDictionary<string, object> keys)
        {
            var param = entity.GetDynamicParameters(null);
            param.Add("Mandant", manId);
            foreach (var k in keys) param.Add(k.Key, k.Value);
            conn.Execute(sql, param, trans);
        }

        public static void Delete(IDbConnection conn, IDbTransaction trans, short manId, string prefix, IDictionary<string, object> keys)
        {
            // Runs one delete per table with the same key filter, so every row stored under the
            // record goes, whatever pallets or positions it holds.
            foreach (var table in Tables)
                conn.Execute($"delete from {prefix}{table} where {Where(keys)}", Param(manId, keys), trans);
        }
    }
}
