/*
 * Reads and writes batch rows of pallet positions in abaPalettenPosChargen through Dapper.
 * GetStammSaveString asks SqlBuilder for a save statement keyed on company, shipping unit,
 * document year, position id and batch. GetStamm loads all batch rows of one pallet into a
 * PalettePosChargeItemCollection.
 */
using System.Data;
using belnetor.Shared.Data;
using Dapper;

namespace belnetor.RENROZO.Paletten
{
    /// <summary>
    /// Batches of pallet positions (abaPalettenPosChargen).
    /// </summary>
    public static class PalettePosChargeData
    {
        /// <summary>
        /// Handed to SqlBuilder as the read-only property list, so Timestamp is named as read-only
        /// for the save statement.
        /// </summary>
        private static readonly string SqlReadOnlyProperties = nameof(PalettePosChargeItem.Timestamp);

        internal static string GetStammSaveString(IDbConnection connection, IDbTransaction transaction = null)
        {
            return SqlBuilder.GetSqlSaveString<PalettePosChargeItem>(connection, transaction, "abaPalettenPosChargen",
                "Mandant=@Mandant and Versandeinheit=@Versandeinheit and BelegJahr=@BelegJahr and StId=@StId and Charge=@Charge",
                null,
                SqlReadOnlyProperties);
        }

        public static PalettePosChargeItemCollection GetStamm(IDbConnection connection, IDbTransaction transaction, short manId, long versandeinheit, short belegJahr)
        {
            // The read uses readuncommitted, so it can see uncommitted rows of other transactions.
            // Only the three pallet key columns filter, so the batches of every position of that
            // pallet come back in one list.
            var sql = "select * from abaPalettenPosChargen with (readuncommitted) where Mandant = @Mandant and Versandeinheit = @Versandeinheit and BelegJahr = @BelegJahr";
            var result = new PalettePosChargeItemCollection();
            result.AddRange(connection.Query<PalettePosChargeItem>(sql, new { Mandant = manId, Versandeinheit = versandeinheit, BelegJahr = belegJahr }, transaction));
            return result;
        }
    }
}
