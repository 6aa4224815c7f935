/*
 * Appends per-Entsorger history rows and removes all rows of one history entry. Save always
 * inserts, leaving ID to the database and reading the generated value back into the item. Delete
 * matches HistorieID, so it clears every Entsorger row of that history entry at once.
 */
using belnetor.Sage100.Integration.Data;
using belnetor.Shared.Data;
using Renlarex.OfficeLine.Engine;

namespace belnetor.Sage100.Wawi.VerpackVerordnung
{
    /// <summary>
    /// Datenzugriffe auf Verpackungsverordnung Historie Data.
    /// </summary>
    public static class VerpackVerordnungHistorieEntsorgerData
    {
        public const string Table = "abaVerpackVerordnungHistorieEntsorger";

        private const string IgnoreProperties = "ID";

        public static void Delete(Mandant mandant, int historieId)
        {
            string sql = $"delete from {Table} where HistorieID = @historieId";

            GenericDeviceDapper.Execute(mandant.MainDevice, sql, new { Mandant = mandant.Id,
                                                                       historieId = historieId });
        }

        public static void Save(Mandant mandant, VerpackVerordnungHistorieEntsorgerItem item)
        {
            var sql = SqlBuilder.GetSqlInsertString<VerpackVerordnungHistorieEntsorgerItem>(mandant.MainDevice.RealConnection(),
                                                                                            mandant.MainDevice.RealTransaction(),
                                                                                            Table,
                                                                                            ignoreProperties: IgnoreProperties);
            // SCOPE_IDENTITY returns the ID produced by the insert just before it in the same
            // batch.
            sql += "; select SCOPE_IDENTITY();";

            item.ID = GenericDeviceDapper.ExecuteScalar<int>(mandant.MainDevice, sql, item);
        }
    }
}
