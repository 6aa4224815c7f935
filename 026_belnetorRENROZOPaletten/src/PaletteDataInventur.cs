// Own missing logic of 026 (called by 095): the pallets counted on a count list line (position 0: on the count list as
// a whole), kept in abaIVPaletten and its child tables; archived to the ...Historie tables when the count is taken over.
using System.Collections.Generic;
using System.Data;
using Dapper;

namespace belnetor.RENROZO.Paletten
{
    public static class PaletteDataInventur
    {
        private const string Prefix = "abaIV";
        private static readonly string[] Tables = { "Paletten", "PalettenLadungstraeger", "PalettenPos", "PalettenPosChargen", "PalettenPosSerienNr" };

        private static Dictionary<string, object> Keys(int zaehllisteId, int position) =>
            new Dictionary<string, object> { { "ZaehllisteID", zaehllisteId }, { "Position", position } };

        public static PaletteItemCollection Get(IDbConnection conn, IDbTransaction trans, short manId, int zaehllisteId, int position) =>
            PaletteSnapshotData.Get(conn, trans, manId, Prefix, Keys(zaehllisteId, position));

        public static void Insert(IDbConnection conn, IDbTransaction trans, short manId, int zaehllisteId, int position, IEnumerable<PaletteItem> paletten) =>
            PaletteSnapshotData.Insert(conn, trans, manId, Prefix, Keys(zaehllisteId, position), paletten);

        public static void Delete(IDbConnection conn, IDbTransaction trans, short manId, int zaehllisteId, int position) =>
            PaletteSnapshotData.Delete(conn, trans, manId, Prefix, Keys(zaehllisteId, position));

        /// <summary>
        /// All pallets of the count list.
        /// </summary>
        public static void Delete(IDbConnection conn, IDbTransaction trans, short manId, int zaehllisteId) =>
            PaletteSnapshotData.Delete(conn, trans, manId, Prefix, new Dictionary<string, object> { { "ZaehllisteID", zaehllisteId } });

        /// <summary>
        /// Copies the count list's pallets to the history tables (an earlier copy of the count list is replaced), then
        /// deletes them.
        /// </summary>
        public static void ArchiveIVPaletten(IDbConnection conn, IDbTransaction trans, short manId, int zaehllisteId)
        {
            var param = new { Mandant = manId, ZaehllisteID = zaehllisteId };
            foreach (var table in Tables)
            {
                conn.Execute($"delete from {Prefix}{table}Historie where Mandant = @Mandant and ZaehllisteID = @ZaehllisteID", param, trans);
                conn.Execute($"insert into {Prefix}{table}Historie select * from {Prefix}{table} where Mandant = @Mandant and ZaehllisteID = @ZaehllisteID", param, trans);
            }
            Delete(conn, trans, manId, zaehllisteId);
        }
    }
}
