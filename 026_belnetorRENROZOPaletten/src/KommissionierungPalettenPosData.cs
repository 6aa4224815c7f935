/*
 * Inserts picked pallet positions in one Dapper call, which runs the SqlBuilder insert statement
 * once per list element; an empty list returns before the statement is built or run.
 */
using System.Collections.Generic;
using System.Data;
using belnetor.Shared.Data;
using Dapper;

namespace belnetor.RENROZO.Paletten
{
    /// <summary>
    /// Writes the picked pallet positions (abaKommissionierungPalettenPos).
    /// </summary>
    public static class KommissionierungPalettenPosData
    {
        public static void Insert(IDbConnection conn, IDbTransaction trans, List<KommissionierungPalettenPosItem> items)
        {
            if (items.Count == 0) return;
            conn.Execute(SqlBuilder.GetSqlInsertString<KommissionierungPalettenPosItem>(conn, trans, "abaKommissionierungPalettenPos"), items, trans);
        }
    }
}
