// Own missing logic of 026 (called by 095 and 072): the pallets of a stock posting, kept under its BuchungsID in
// abaLagerPaletten and its child tables.
using System.Collections.Generic;
using System.Data;

namespace belnetor.RENROZO.Paletten
{
    public static class PaletteDataLager
    {
        private const string Prefix = "abaLager";

        private static Dictionary<string, object> Keys(int buchungsId) => new Dictionary<string, object> { { "BuchungsID", buchungsId } };

        public static PaletteItemCollection Get(IDbConnection conn, IDbTransaction trans, short manId, int buchungsId) =>
            PaletteSnapshotData.Get(conn, trans, manId, Prefix, Keys(buchungsId));

        public static void Insert(IDbConnection conn, IDbTransaction trans, short manId, int buchungsId, IEnumerable<PaletteItem> paletten) =>
            PaletteSnapshotData.Insert(conn, trans, manId, Prefix, Keys(buchungsId), paletten);

        public static void Delete(IDbConnection conn, IDbTransaction trans, short manId, int buchungsId) =>
            PaletteSnapshotData.Delete(conn, trans, manId, Prefix, Keys(buchungsId));
    }
}
