using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using belnetor.Shared.Data;
using Dapper;

namespace belnetor.RENROZO.Paletten
{
    /// <summary>
    /// Reads pallets (abaPaletten with positions, batches, serial numbers, load carriers) and keeps the master
    /// copies (Stamm) that a pallet operation changes; SaveStamm writes them.
    /// </summary>
    public class PaletteData
    {
        public PalettenCache _palettenStamm = new PalettenCache();

        private static readonly string SqlReadOnlyProperties = nameof(PaletteItem.Timestamp);

        internal static string GetStammSaveString(IDbConnection connection, IDbTransaction transaction = null)
        {
            return SqlBuilder.GetSqlSaveString<PaletteItem>(connection, transaction, "abaPaletten",
                "Mandant=@Mandant and Versandeinheit=@Versandeinheit and Belegjahr=@Belegjahr", null, SqlReadOnlyProperties);
        }

        /// <summary>
        /// The pallet as stored, a new instance on every call; null when there is none.
        /// </summary>
        public PaletteItem Get(IDbConnection conn, IDbTransaction trans, short manId, long versandeinheit, short belegJahr)
        {
            const string sql = "select * from abaPaletten with (readuncommitted) where Mandant = @Mandant and Versandeinheit = @Versandeinheit and Belegjahr = @Belegjahr";
            var palette = DapperIntegration.QueryWithUserFieldsFirstOrDefault<PaletteItem>(conn, sql, new { Mandant = manId, Versandeinheit = versandeinheit, Belegjahr = belegJahr }, trans);
            if (palette == null) return null;

            var positionen = PalettePosData.GetStamm(conn, trans, manId, versandeinheit, belegJahr).ToList();
            foreach (var pos in positionen)
                pos.ParentPalette = palette;
            // Subpositions hang below the position their ReferenzStID names.
            foreach (var pos in positionen)
            {
                var parent = pos.ReferenzStID.GetValueOrDefault() == 0 ? null : positionen.Find(p => p.StID == pos.ReferenzStID);
                if (parent != null) parent.SubPositionen.Add(pos);
                else palette.Positionen.Add(pos);
            }

            palette.LadungstraegerCol.AddRange(PaletteLadungstraegerData.GetPalettenStamm(conn, trans, manId, versandeinheit, belegJahr));
            palette.EntityStatus = EntityStatus.Loaded;
            return palette;
        }

        /// <summary>
        /// The pallet of the latest document year with this shipping unit.
        /// </summary>
        public PaletteItem Get(IDbConnection conn, IDbTransaction trans, short manId, long versandeinheit)
        {
            const string sql = "select top 1 Belegjahr from abaPaletten with (readuncommitted) where Mandant = @Mandant and Versandeinheit = @Versandeinheit order by Belegjahr desc";
            var belegJahr = conn.ExecuteScalar<short?>(sql, new { Mandant = manId, Versandeinheit = versandeinheit }, trans);
            return belegJahr == null ? null : Get(conn, trans, manId, versandeinheit, belegJahr.Value);
        }

        /// <summary>
        /// The master copy of the pallet: read once, then the same instance until SaveStamm.
        /// </summary>
        public PaletteItem GetStamm(IDbConnection conn, IDbTransaction trans, short manId, long versandeinheit, short belegJahr)
        {
            var palette = _palettenStamm.Get(versandeinheit, belegJahr);
            if (palette != null) return palette;

            palette = Get(conn, trans, manId, versandeinheit, belegJahr);
            if (palette != null) _palettenStamm.Add(palette);
            return palette;
        }

        /// <summary>
        /// A new pallet with its shipping unit number (SSCC), as master copy; a template gives its head data.
        /// </summary>
        public PaletteItem GetNewPalette(IDbConnection conn, IDbTransaction trans, short manId, string hersteller, long versandeinheit, short belegjahr
            , int externalILN, short machineNummer, PaletteItem templatePalette)
        {
            var palette = templatePalette != null ? templatePalette.Clone(false) : new PaletteItem();
            palette.Mandant = manId;
            palette.Versandeinheit = 0;
            palette.VaterVersandeinheit = null;
            palette.VaterBelegjahr = null;
            palette.LfdNummerInFA = null;
            palette.LfdNummerInAbfBeleg = 0;
            palette.Timestamp = null;
            palette.Aktiv = true;
            palette.IstGeloescht = false;
            palette.HergestelltVon = hersteller;
            palette.UserDefinedFields = UserDefinedFieldsProvider.GetUserDefinedFields(conn, trans, palette.UserDefinedFieldsClassName);
            palette.EntityStatus = EntityStatus.Added;

            if (belegjahr == 0) belegjahr = (short)DateTime.Today.Year;
            PaletteDataFunctions.SetNewVersandeinheit(conn, trans, palette, manId, versandeinheit, belegjahr, externalILN, machineNummer);

            _palettenStamm.AddOrReplace(palette);
            return palette;
        }

        /// <summary>
        /// Writes every master copy: pallet head, positions, batches, serial numbers, load carriers.
        /// </summary>
        /// <summary>
        /// Marks the pallet of the print item as printed now.
        /// </summary>
        public static void UpdateGedrucktDatum(IDbConnection conn, IDbTransaction trans, short manId, PaletteItem palette)
        {
            const string sql = "update abaPaletten set GedrucktDatum = @Datum where Mandant = @Mandant and Versandeinheit = @Versandeinheit and Belegjahr = @Belegjahr";
            conn.Execute(sql, new { Datum = DateTime.Now, Mandant = manId, palette.Versandeinheit, palette.Belegjahr }, trans);
        }

        /// <summary>
        /// The pallets holding the batch of the article variant; with nurInBestand only those in stock, with freigabeStatus
        /// only those in one of the states, with sperrgruende only those locked for one of the reasons.
        /// </summary>
        public static IEnumerable<PaletteKey> GetPalettenWithCharge(IDbConnection conn, IDbTransaction trans, short manId, string artikelnummer, int auspraegungId,
            string charge, bool nurInBestand, belnetor.Shared.FreigabeStatus[] freigabeStatus = null, int[] sperrgruende = null)
        {
            var sql = "select distinct p.Mandant, p.Versandeinheit, p.Belegjahr from abaPaletten p"
                + " inner join abaPalettenPos pos on pos.Mandant = p.Mandant and pos.Versandeinheit = p.Versandeinheit and pos.Belegjahr = p.Belegjahr"
                + " inner join abaPalettenPosChargen c on c.Mandant = pos.Mandant and c.Versandeinheit = pos.Versandeinheit and c.Belegjahr = pos.Belegjahr and c.StID = pos.StID"
                + " where p.Mandant = @Mandant and pos.Artikelnummer = @Artikelnummer and pos.AuspraegungID = @AuspraegungID and c.Charge = @Charge";
            if (nurInBestand)
                sql += " and p.IstInBestand = -1";
            if (freigabeStatus != null)
                sql += " and p.FreigabeStatus in @FreigabeStatus";
            if (sperrgruende != null)
                sql += " and exists (select 1 from abaPalettenSperrgruende s where s.Mandant = p.Mandant and s.Versandeinheit = p.Versandeinheit"
                    + " and s.Belegjahr = p.Belegjahr and s.IstGesperrt = -1 and s.Sperrgrund in @Sperrgruende)";
            return conn.Query<PaletteKey>(sql, new
            {
                Mandant = manId, Artikelnummer = artikelnummer, AuspraegungID = auspraegungId, Charge = charge,
                FreigabeStatus = freigabeStatus?.Select(f => (short)f).ToArray(), Sperrgruende = sperrgruende
            }, trans).ToList();
        }

        /// <summary>The quantity changes of this run on the pallets read so far (PalettenCache.GetDelta), for 078.</summary>
        public PalPosReferenceItemCollection GetProcessingDelta() => _palettenStamm.GetDelta();

        public void SaveStamm(IDbConnection conn, IDbTransaction trans)
        {
            foreach (var palette in _palettenStamm.Paletten)
            {
                palette.Calculate(true);
                palette.UpdateKeys();

                conn.Execute(GetStammSaveString(conn, trans), palette.GetDynamicParameters(null), trans);

                const string keys = "Mandant=@Mandant and Versandeinheit=@Versandeinheit and BelegJahr=@BelegJahr";
                var keyParam = new { palette.Mandant, palette.Versandeinheit, BelegJahr = palette.Belegjahr };
                conn.Execute("delete from abaPalettenPosChargen where " + keys, keyParam, trans);
                conn.Execute("delete from abaPalettenPosSerienNr where " + keys, keyParam, trans);
                conn.Execute("delete from abaPalettenLadungstraeger where " + keys, keyParam, trans);

                foreach (var pos in palette.Positionen.ToFlatList())
                {
                    conn.Execute(PalettePosData.GetStammSaveString(conn, trans), pos.GetDynamicParameters(null), trans);
                    foreach (var charge in pos.Chargen)
                        conn.Execute(PalettePosChargeData.GetStammSaveString(conn, trans), charge.GetDynamicParameters(null), trans);
                    foreach (var sn in pos.Seriennummern)
                        conn.Execute(PalettePosSeriennummerData.GetStammSaveString(conn, trans), sn.GetDynamicParameters(null), trans);
                }

                foreach (var lt in palette.LadungstraegerCol)
                    conn.Execute(PaletteLadungstraegerData.GetStammSaveString(conn, trans), lt.GetDynamicParameters(null), trans);

                palette.EntityStatus = EntityStatus.Unchanged;
            }
            _palettenStamm.Clear();
        }
    }
}
