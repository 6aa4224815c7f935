/*
 * Reads the load-carrier rows of one MDE document from abaMdeBelegeLadungstraeger, matching the
 * four key columns in _clause, inside the caller's transaction when one is passed.
 */
#nullable enable

using belnetor.Data;
using Dapper;
using System.Collections.Generic;
using System.Data;

namespace belnetor.MdeNext.Data
{
    public static class MdeBelegeLadungstraegerData
    {
        #region constants

        public const string TableBelegeLadungstraeger = "abaMdeBelegeLadungstraeger";

        /// <summary>
        /// A document is identified by Mandant, SessionId, MachineID and MdeBelID together, and
        /// MdeBelegeData uses the same key.
        /// </summary>
        const string _clause = "Mandant = @Mandant and SessionId = @SessionID and MachineID = @MachineID and MdeBelID = @MdeBelID";

        #endregion constants

        public static IEnumerable<MdeBelegLadungstraeger> Get(IDbConnection conn, IDbTransaction? trans
            , short manId, int sessionId, string machineId
            , long mdeBelId)
        {
            string query = $"select * from {TableBelegeLadungstraeger} where {_clause}";

            // MdeBelegeData.Get turns this sequence into the document's Ladungstraeger list.
            return conn.QueryWithUserFields<MdeBelegLadungstraeger>(query, new { Mandant = manId, SessionID = sessionId, machineId = machineId, mdeBelId = mdeBelId }, trans);
        }

    }
}
