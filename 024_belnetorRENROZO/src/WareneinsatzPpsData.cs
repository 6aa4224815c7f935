/*
 * Queues goods-usage entries for PPS per mandant, BelID and type, reads back the unprocessed ones,
 * marks entries processed and deletes old processed ones. The key-value Save inserts a set of
 * values as rows that share one creation time, in batches. An entry stays unprocessed while
 * VerarbeitetStatus is 0 or null. UpdateVerarbeitet sets it to 1 with the server time, and Delete
 * removes such rows once that time is 14 days old.
 */
using System.Collections.Generic;
using System.Data;
using System.Linq;
using belnetor.Shared.Data;
using Dapper;

namespace belnetor.RENROZO
{
    public static class WareneinsatzPpsData
    {
        private const string Table = "abaWareneinsatzPps";

        /// <summary>
        /// Gibt alle unverarbeiteten IWareneinsaetze vom Typ angegeben für den angegebenen Mandanten
        /// </summary>
        /// <returns>Liste aller unverarbeiteten IWareneinsaetze vom Typ angegeben für den angegebenen Mandanten</returns>
        public static IEnumerable<WareneinsatzPpsItem> GetUnverarbeitet(IDbConnection conn, IDbTransaction trans, short manId, WareneinsatzPpsType wareneinsatzPpsType)
        {
            // The inner join leaves out entries whose BelID has no row in the PPS order table. A
            // null status counts as unprocessed, and a null Typ compares as -1.
            var sql = $@"SELECT w.* FROM abaWareneinsatzPps w WITH (READUNCOMMITTED)
                        INNER JOIN ELBELORPpsFaBelege b WITH (READUNCOMMITTED) ON b.Mandant = w.Mandant AND b.BelID = w.BelID
                        WHERE w.Mandant = @Mandant AND isnull(w.VerarbeitetStatus, 0) = 0 and isnull(w.Typ, -1) = @WareneinsatzPpsType";

            return conn.Query<WareneinsatzPpsItem>(sql, new { Mandant = manId, WareneinsatzPpsType = (short)wareneinsatzPpsType }, trans);
        }

        /// <summary>
        /// Savet ein WareneinsatzItem in den Table abaWareneinsatzPps
        /// </summary>
        public static void Save(IDbConnection conn, IDbTransaction trans, WareneinsatzPpsItem item)
        {
            var sql = SqlBuilder.GetSqlInsertString<WareneinsatzPpsItem>(conn, trans, Table, null, "ID");
            sql += "; select SCOPE_IDENTITY();";

            // SCOPE_IDENTITY in the same batch returns the new row's identity, which is written
            // back to item.ID.
            item.ID = conn.ExecuteScalar<int>(sql, item, trans);
        }

        /// <summary>
        /// Savet alle keyValues als Wareneinsaetze in den Table abaWareneinsatzPps
        /// </summary>
        public static void Save(IDbConnection conn, IDbTransaction trans, short manId, int belId, WareneinsatzPpsType wareneinsatzPpsType, HashSet<string> keyValues)
        {
            // A null or empty set inserts nothing and runs no statement.
            if (keyValues == null || keyValues.Count == 0) return;

            var now = System.DateTime.Now;

            // 1000 rows is the most that one SQL Server INSERT ... VALUES accepts, and 1000 key
            // parameters plus the five shared ones stay under the 2100 parameter limit. For
            // example, 2500 values run as three statements of 1000, 1000 and 500 rows.
            foreach (var subset in Batch(keyValues, 1000))
            {
                // Fresh parameters for each batch, so the names KeyValue0 to KeyValue999 can be
                // reused in every statement.
                var dynamicParameters = new DynamicParameters();
                var values = new List<string>();

                dynamicParameters.Add("Mandant", manId);
                dynamicParameters.Add("BelID", belId);
                dynamicParameters.Add("Typ", (short)wareneinsatzPpsType);
                dynamicParameters.Add("ErstelltDatum", now);
                dynamicParameters.Add("VerarbeitetStatus", 0);

                for (var i = 0; i < subset.Count; i++)
                {
                    var param = "KeyValue" + i;

                    values.Add($"(@Mandant, @BelID, @Typ, @{param}, @ErstelltDatum, @VerarbeitetStatus)");
                    dynamicParameters.Add(param, subset[i]);
                }

                var sql = $"INSERT INTO {Table} (Mandant, BelID, Typ, KeyValue, ErstelltDatum, VerarbeitetStatus) VALUES {string.Join(", ", values)};";
                conn.Execute(sql, dynamicParameters, trans);
            }
        }

        public static void UpdateVerarbeitet(IDbConnection conn, IDbTransaction trans, short manId, WareneinsatzPpsType wareneinsatzPpsType, int[] belIds)
        {
            // Dapper expands @belIds into one parameter per array element.
            var sql = "update abaWareneinsatzPps set VerarbeitetStatus = 1, VerarbeitetDatum = GetDate() where Mandant = @Mandant and Typ = @WareneinsatzPpsType and BelId in @belIds";

            conn.Execute(sql, new { Mandant = manId, WareneinsatzPpsType = (short) wareneinsatzPpsType, belIds = belIds }, trans);
        }

        public static void Delete(IDbConnection conn, IDbTransaction trans, short manId)
        {
            // Rows with a null VerarbeitetDatum are kept, since the date comparison is not true
            // for null.
            var sql = "delete abaWareneinsatzPps where Mandant = @Mandant and isnull(VerarbeitetStatus, 0) = 1 and VerarbeitetDatum <= DateAdd(day, -14, Getdate())";

            conn.Execute(sql, new { Mandant = manId }, trans);
        }

        private static IEnumerable<List<T>> Batch<T>(IEnumerable<T> source, int batchSize)
        {
            if (source == null) throw new System.ArgumentNullException(nameof(source));
            if (batchSize <= 0) throw new System.ArgumentOutOfRangeException(nameof(batchSize));

            var batch = new List<T>(batchSize);

            foreach (var item in source)
            {
                batch.Add(item);

                if (batch.Count == batchSize)
                {
                    yield return batch;
                    // Starts a new list after each yield, so a batch already handed out is not
                    // changed by further adds.
                    batch = new List<T>(batchSize);
                }
            }

            if (batch.Count > 0)
            {
                yield return batch;
            }
        }
    }
}
