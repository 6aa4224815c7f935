/*
 * Loads and stores the load carriers of an MDE document in its live, history or archive table,
 * picked from a TableMode by GetModeTable. Get filters by the document's four-part key and reads
 * through QueryWithUserFields. Insert sends the item's GetDynamicParameters result to SQL that
 * SqlBuilder builds for the chosen table, inside the caller's transaction.
 */
using System.Collections.Generic;
using System.Data;
using Dapper;
using belnetor.Shared.Data;

namespace belnetor.Mde
{
    public static class MdeBelegeLadungstraegerData
    {
        public const string TableBelegeLadungstraeger = "abaMdeBelegeLadungstraeger";
        public const string TableBelegeLadungstraegerHistorie = "abaMdeHistorieBelegeLadungstraeger";
        public const string TableBelegeLadungstraegerArchiv = "abaMdeArchivBelegeLadungstraeger";


        /// <summary>
        /// Client, session, machine and document id together select the rows of exactly one MDE
        /// document.
        /// </summary>
        const string _clause = "Mandant = @Mandant and SessionId = @SessionID and MachineID = @MachineId and MdeBelID = @MdeBelId";

        public static string GetModeTable(TableMode mode)
        {
            // Any mode other than Archiv or Historie, Default included, maps to the live table.
            switch (mode)
            {
                case TableMode.Archiv:
                    return TableBelegeLadungstraegerArchiv;
                case TableMode.Historie:
                    return TableBelegeLadungstraegerHistorie;
                default:
                    return TableBelegeLadungstraeger;
            }
        }

        /// <summary>
        /// Gets all with the given keys.
        /// </summary>
        /// <param name="conn"></param>
        /// <param name="trans"></param>
        /// <param name="manId"></param>
        /// <param name="sessionId"></param>
        /// <param name="machineId"></param>
        /// <param name="mdeBelId"></param>
        /// <param name="mode"></param>
        /// <returns></returns>
        public static IEnumerable<MdeBelegLadungstraeger> Get(IDbConnection conn, IDbTransaction trans, short manId, int sessionId, string machineId, long mdeBelId, TableMode mode)
        {
            // Only constant table names are concatenated, and the key values are bound as
            // parameters. The readuncommitted hint reads rows of open transactions without waiting
            // on their locks.
            var sql = "select * from " + GetModeTable(mode) + " with (readuncommitted) where " + _clause;
            // Rows are read through QueryWithUserFields rather than a plain Dapper Query.
            return DapperIntegration.QueryWithUserFields<MdeBelegLadungstraeger>(conn, sql, new { Mandant = manId, SessionID = sessionId, MachineID = machineId, MdeBelId = mdeBelId }, trans);
        }

        /// <summary>
        /// Inserts an item
        /// </summary>
        /// <param name="conn"></param>
        /// <param name="trans"></param>
        /// <param name="item"></param>
        /// <param name="saveMode"></param>
        public static void Insert(IDbConnection conn, IDbTransaction trans, MdeBelegLadungstraeger item, TableMode saveMode)
        {
            var modeTable = GetModeTable(saveMode);
            // Archive inserts pass null in place of the AenderungsNr column name, while live and
            // history inserts pass it.
            var saveAenderungsNr = saveMode == TableMode.Archiv ? null : "AenderungsNr";
            // The parameters come from the item's GetDynamicParameters result rather than from the
            // item object itself.
            conn.Execute(SqlBuilder.GetSqlInsertString<MdeBelegLadungstraeger>(conn, trans, modeTable, null, saveAenderungsNr), item.GetDynamicParameters(), trans);
        }
    }
}
