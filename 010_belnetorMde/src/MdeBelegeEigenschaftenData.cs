/*
 * Reads and inserts the property rows of an MDE document in one of three tables (live, history or
 * archive), chosen from a TableMode by GetModeTable. Get selects every row that matches the
 * document's four-part key. Insert writes one item with SQL that SqlBuilder builds for the chosen
 * table. Both run on the caller's connection and transaction.
 */
using System.Collections.Generic;
using System.Data;
using Dapper;
using belnetor.Shared.Data;

namespace belnetor.Mde
{
    public static class MdeBelegeEigenschaftenData
    {
        public const string TableBelegeEigenschaften = "abaMdeBelegeEigenschaften";
        public const string TableBelegeEigenschaftenHistorie = "abaMdeHistorieBelegeEigenschaften";
        public const string TableBelegeEigenschaftenArchiv = "abaMdeArchivBelegeEigenschaften";

        /// <summary>
        /// Client, session, machine and document id together identify one MDE document, so the
        /// filter excludes the rows of every other document.
        /// </summary>
        const string _clause = "Mandant = @Mandant and SessionId = @SessionID and MachineID = @MachineId and MdeBelID = @MdeBelId";

        public static string GetModeTable(TableMode mode)
        {
            // Default and any unlisted TableMode value both fall back to the live table, so every
            // mode yields a table name.
            switch (mode)
            {
                case TableMode.Archiv:
                    return TableBelegeEigenschaftenArchiv;
                case TableMode.Historie:
                    return TableBelegeEigenschaftenHistorie;
                case TableMode.Default:
                default:
                    return TableBelegeEigenschaften;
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
        public static IEnumerable<MdeBelegeEigenschaft> Get(IDbConnection conn, IDbTransaction trans, short manId, int sessionId, string machineId, long mdeBelId, TableMode mode)
        {
            // Only GetModeTable's constant table names are concatenated into the SQL, and the key
            // values are bound as parameters. The readuncommitted hint lets the select read rows
            // of open transactions without waiting for their locks.
            var sql = "select * from " + GetModeTable(mode) + " with (readuncommitted) where " + _clause;
            return conn.Query<MdeBelegeEigenschaft>(sql, new { Mandant = manId, SessionID = sessionId, MachineID = machineId, MdeBelId = mdeBelId }, trans);
        }

        /// <summary>
        /// Inserts an item
        /// </summary>
        /// <param name="conn"></param>
        /// <param name="trans"></param>
        /// <param name="item"></param>
        /// <param name="saveMode"></param>
        public static void Insert(IDbConnection conn, IDbTransaction trans, MdeBelegeEigenschaft item, TableMode saveMode)
        {
            var modeTable = GetModeTable(saveMode);
            // Archive inserts pass null instead of the AenderungsNr column name to SqlBuilder,
            // while live and history inserts pass it.
            var saveAenderungsNr = saveMode == TableMode.Archiv ? null : "AenderungsNr";
            conn.Execute(SqlBuilder.GetSqlInsertString<MdeBelegeEigenschaft>(conn, trans, modeTable, null, saveAenderungsNr), item, trans);
        }
    }
}
