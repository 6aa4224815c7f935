/*
 * Appends Land rows of Inhaltsstoff history and removes all of them for one history entry. Save
 * always inserts, lets the database assign ID and stores the SCOPE_IDENTITY value in the item.
 * InhaltsstoffID and HistorieID have to be set beforehand, as
 * VerpackVerordnungHistorieInhaltsstoffeData.Save does. Delete matches HistorieID, so it removes
 * the Land rows of every Inhaltsstoff of that entry.
 */
using belnetor.Sage100.Integration.Data;
using belnetor.Shared.Data;
using Renlarex.OfficeLine.Engine;

namespace belnetor.Sage100.Wawi.VerpackVerordnung
{
    /// <summary>
    /// Datenzugriffe auf Verpackungsverordnung Historie Inhaltsstoffe-Länder.
    /// </summary>
    public static class VerpackVerordnungHistorieInhaltsstoffeLandData
    {
        public const string Table = "abaVerpackVerordnungHistorieInhaltsstoffeLaender";

        private const string IgnoreProperties = "ID";

        public static void Delete(Mandant mandant, int historieId)
        {
            string sql = $"delete from {Table} where HistorieID = @historieId";

            GenericDeviceDapper.Execute(mandant.MainDevice, sql, new { Mandant = mandant.Id,
                                                                       historieId = historieId });
        }

        public static void Save(Mandant mandant, VerpackVerordnungHistorieInhaltsstoffeLandItem item)
        {
            var sql = SqlBuilder.GetSqlInsertString<VerpackVerordnungHistorieInhaltsstoffeLandItem>(mandant.MainDevice.RealConnection(),
                                                                                                    mandant.MainDevice.RealTransaction(),
                                                                                                    Table,
                                                                                                    ignoreProperties: IgnoreProperties);
            // The appended select returns the identity created by the insert, read as an int.
            sql += "; select SCOPE_IDENTITY();";

            item.ID = GenericDeviceDapper.ExecuteScalar<int>(mandant.MainDevice, sql, item);
        }
    }
}
