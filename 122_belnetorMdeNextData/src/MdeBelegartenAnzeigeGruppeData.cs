/*
 * Loads a Mandant's active display groups for document types, ordered by AnzeigeIndex. For the
 * list form, each group's Belegarten is filled from MdeBelegartenData, filtered by user and
 * workplace, with one extra query per group.
 */
using System.Data;
using belnetor.Extensions.Data;
using Dapper;
using System.Collections.Generic;
using System.Linq;

namespace belnetor.Mde.Next.Data
{
    public static class MdeBelegartenAnzeigeGruppeData
    {
        public static IEnumerable<MdeBelegartenAnzeigegruppeItem> Get(IDbConnection conn, IDbTransaction trans, short manId, string username, string arbeitsplatz)
        {
            var sql = "Select * from abaMdeBelegartenAnzeigeGruppen where Aktiv = -1 and Mandant = @Mandant order by AnzeigeIndex";
            var result = conn.Query<MdeBelegartenAnzeigegruppeItem>(sql, new { Mandant = manId }, trans);
            // Dapper buffers the result, so the Belegarten added here remain on the returned
            // items.
            foreach (var item in result) item.Belegarten.AddRange(MdeBelegartenData.Get(conn, trans, manId, item.ID, username, arbeitsplatz));
            return result;
        }
        /// <summary>
        /// The lookup by ID has no Aktiv filter and returns null when no group matches.
        /// </summary>
        public static MdeBelegartenAnzeigegruppeItem Get(IDbConnection conn, IDbTransaction trans, short manId, int id)
        {
            var sql = "Select * from abaMdeBelegartenAnzeigeGruppen where ID = @id and Mandant = @Mandant order by AnzeigeIndex";
            return conn.QueryFirstOrDefault<MdeBelegartenAnzeigegruppeItem>(sql, new { Mandant = manId, id = id }, trans);
        }
    }
}
