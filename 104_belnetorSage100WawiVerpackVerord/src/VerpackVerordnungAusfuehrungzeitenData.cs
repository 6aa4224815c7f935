/*
 * Stores and deletes execution-time records. Save picks its path by the item's ID: a nonzero ID
 * runs the SqlBuilder upsert as is, while a zero ID also reads the generated ID back into the
 * item. A second Save of the same object therefore takes the first path.
 */
using belnetor.Sage100.Integration.Data;
using belnetor.Shared.Data;
using Renlarex.OfficeLine.Engine;

namespace belnetor.Sage100.Wawi.VerpackVerordnung
{
    /// <summary>
    /// Datenzugriffe auf Verpackungsverordnung Ausführungszeiten.
    /// </summary>
    public static class VerpackVerordnungAusfuehrungzeitenData
    {
        public const string Table = "abaVerpackVerordnungAusfuehrungsZeiten";

        /// <summary>
        /// Passed to SqlBuilder as ignoreProperties; ID is the identity value that Save reads back
        /// with SCOPE_IDENTITY.
        /// </summary>
        private const string IgnoreProperties = "ID";

        private const string _clause = "Mandant = @Mandant and ID = @ID";

        public static void Delete(Mandant mandant, int id)
        {
            string sql = $"delete from {Table} where ID = @id";

            GenericDeviceDapper.Execute(mandant.MainDevice, sql, new { Mandant = mandant.Id,
                                                                       id = id });
        }

        public static void Save(Mandant mandant, VerpackVerordnungAusfuehrungzeitenItem item)
        {
            var sql = SqlBuilder.GetSqlUpsertString<VerpackVerordnungAusfuehrungzeitenItem>(mandant.MainDevice.RealConnection(),
                                                                          mandant.MainDevice.RealTransaction(),
                                                                          Table,
                                                                          _clause,
                                                                          ignoreProperties: IgnoreProperties);
            if (item.ID != 0)
                GenericDeviceDapper.Execute(mandant.MainDevice, sql, item);
            else
            {
                // SCOPE_IDENTITY returns the identity created by the insert in this same batch,
                // which ExecuteScalar hands back as the new ID.
                sql += "; select SCOPE_IDENTITY();";
                item.ID = GenericDeviceDapper.ExecuteScalar<int>(mandant.MainDevice, sql, item);
            }
        }
    }
}
