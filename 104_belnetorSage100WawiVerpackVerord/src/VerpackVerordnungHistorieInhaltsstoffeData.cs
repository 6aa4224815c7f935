/*
 * Appends Inhaltsstoff history rows together with their Land rows, and removes all rows of one
 * history entry. Save inserts the Inhaltsstoff first and reads back its generated ID. Each entry
 * in Laender then receives that ID as InhaltsstoffID, along with the HistorieID, before
 * VerpackVerordnungHistorieInhaltsstoffeLandData inserts it. Delete clears only this table.
 */
using belnetor.Sage100.Integration.Data;
using belnetor.Shared.Data;
using Renlarex.OfficeLine.Engine;

namespace belnetor.Sage100.Wawi.VerpackVerordnung
{
    /// <summary>
    /// Datenzugriffe auf Verpackungsverordnung Historie Inhaltsstoff Data.
    /// </summary>
    public static class VerpackVerordnungHistorieInhaltsstoffeData
    {
        public const string Table = "abaVerpackVerordnungHistorieInhaltsstoffe";

        private const string IgnoreProperties = "ID";

        public static void Delete(Mandant mandant, int historieId)
        {
            string sql = $"delete from {Table} where HistorieID = @historieId";

            GenericDeviceDapper.Execute(mandant.MainDevice, sql, new { Mandant = mandant.Id,
                                                                       historieId = historieId });
        }

        public static void Save(Mandant mandant, VerpackVerordnungHistorieInhaltsstoffeItem item)
        {
            var sql = SqlBuilder.GetSqlInsertString<VerpackVerordnungHistorieInhaltsstoffeItem>(mandant.MainDevice.RealConnection(),
                                                                                            mandant.MainDevice.RealTransaction(),
                                                                                            Table,
                                                                                            ignoreProperties: IgnoreProperties);
            sql += "; select SCOPE_IDENTITY();";

            item.ID = GenericDeviceDapper.ExecuteScalar<int>(mandant.MainDevice, sql, item);

            // This loop must follow the insert above, since item.ID holds the new row's ID only
            // after it; an empty Laender list stores the Inhaltsstoff alone.
            foreach (var land in item.Laender)
            {
                land.InhaltsstoffID = item.ID;
                land.HistorieID = item.HistorieID;
                //Save() includes an Insert, so that ID will be returned in land
                VerpackVerordnungHistorieInhaltsstoffeLandData.Save(mandant, land);
            }
        }
    }
}
