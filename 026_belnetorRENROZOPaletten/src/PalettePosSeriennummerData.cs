/*
 * Provides the SQL for saving, deleting and tracking the serial numbers on palette positions, and
 * reads them back by palette and, optionally, by position.
 */
using System.Collections.Generic;
using System.Data;
using belnetor.Shared.Data;
using Dapper;

namespace belnetor.RENROZO.Paletten
{
    public static class PalettePosSeriennummerData
    {
        /// <summary>
        /// Passed to the save builder as the read-only property list; only Timestamp is in it.
        /// </summary>
        private static readonly string SqlReadOnlyProperties = nameof(PalettePosSerienNummerItem.Timestamp);

        internal static string GetStammSaveString(IDbConnection connection, IDbTransaction transaction = null)
        {
            return SqlBuilder.GetSqlSaveString<PalettePosSerienNummerItem>(connection, transaction, "abaPalettenPosSerienNr", 
                "Mandant=@Mandant and Versandeinheit=@Versandeinheit and BelegJahr=@BelegJahr and StId=@StId and Seriennummer=@Seriennummer", 
                null,
                SqlReadOnlyProperties);
        }

        internal static string GetStammDeleteString()
        {
           // Unlike the save key, this has no Seriennummer condition, so it removes all serial
           // numbers of one position (StId) at once.
           return "delete from abaPalettenPosSerienNr where Mandant=@Mandant and Versandeinheit=@Versandeinheit and BelegJahr=@BelegJahr and StId=@StId";
        }

        internal static string GetTrackingInsertString(IDbConnection connection, IDbTransaction transaction = null)
        {
            return SqlBuilder.GetSqlInsertString<PalettePosSerienNummerItem>(connection, transaction, "abaTrackingPalettenPosSerienNr", "TrackingID");
        }

        public static PalettePosSeriennummerItemCollection GetStamm( IDbConnection connection,  IDbTransaction transaction, short manId, long versandeinheit, short belegJahr, int? stId = null)
        {
            var sql = "select * from abaPalettenPosSerienNr with (readuncommitted) where Mandant = @Mandant and Versandeinheit = @Versandeinheit and BelegJahr = @BelegJahr";
            // Without stId every position of the palette is returned; StId is still passed, but
            // the query does not use it.
            if (stId.HasValue)
                sql = sql + " and StId=@StId";
            var param = new {Mandant = manId, Versandeinheit = versandeinheit, BelegJahr = belegJahr, StId = stId};
            var result = new PalettePosSeriennummerItemCollection();
            result.AddRange(connection.Query<PalettePosSerienNummerItem>(sql, param, transaction));
            return result;
        }
    }
}
