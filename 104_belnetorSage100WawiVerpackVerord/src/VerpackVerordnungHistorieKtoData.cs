/*
 * Appends Kontokorrent history rows and removes all rows of one history entry. Save always
 * inserts, leaving ID to the database and reading the generated value back into the item through
 * SCOPE_IDENTITY. Delete matches HistorieID and so clears every Kto row of that entry.
 */
using belnetor.Sage100.Integration.Data;
using belnetor.Shared.Data;
using Renlarex.OfficeLine.Engine;

namespace belnetor.Sage100.Wawi.VerpackVerordnung
{
    /// <summary>
    /// Datenzugriffe auf Verpackungsverordnung Historie Daten.
    /// </summary>
    public static class VerpackVerordnungHistorieKtoData
    {
        public const string Table = "abaVerpackVerordnungHistorieKto";

        private const string IgnoreProperties = "ID";

        public static void Delete(Mandant mandant, int historieId)
        {
            string sql = $"delete from {Table} where HistorieID = @historieId";

            GenericDeviceDapper.Execute(mandant.MainDevice, sql, new { Mandant = mandant.Id,
                                                                       historieId = historieId });
        }

        public static void Save(Mandant mandant, VerpackVerordnungHistorieKtoItem item)
        {
            var sql = SqlBuilder.GetSqlInsertString<VerpackVerordnungHistorieKtoItem>(mandant.MainDevice.RealConnection(),
                                                                                            mandant.MainDevice.RealTransaction(),
                                                                                            Table,
                                                                                            ignoreProperties: IgnoreProperties);
            // Appending the select in the same batch keeps SCOPE_IDENTITY bound to this insert.
            sql += "; select SCOPE_IDENTITY();";

            item.ID = GenericDeviceDapper.ExecuteScalar<int>(mandant.MainDevice, sql, item);
        }
    }
}
