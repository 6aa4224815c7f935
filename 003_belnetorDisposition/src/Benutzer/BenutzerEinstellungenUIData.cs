/*
 * Loads one user's UI setting rows for a Mandant and master element through Dapper, using the
 * caller's connection and transaction.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using belnetor.Shared.Data;
using Dapper;

namespace belnetor.Disposition.Benutzer
{
    public static class BenutzerEinstellungenUIData
    {
        public static IEnumerable<BenutzerEinstellungenUIItem> Get(IDbConnection conn, IDbTransaction trans, Int16 manId, string username, string masterElement)
        {
            // Sorting by Sichtbar descending puts true rows before false ones. The query sets no
            // order within each group.
            var sql = "select * from abaDisBenutzerEinstellungenUI where Mandant = @Mandant and Benutzer = @Benutzer and MasterElement = @MasterElement order by Sichtbar desc";

            return conn.Query<BenutzerEinstellungenUIItem>(sql, new { Mandant = manId, Benutzer = username, MasterElement = masterElement }, trans);
        }
    }
}
