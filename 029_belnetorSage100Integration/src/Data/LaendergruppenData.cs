/*
 * Reads and writes abaLaendergruppen rows through the Mandant's MainDevice, with SQL built once
 * from LaendergruppenItem when the class is first used. GetListByLand returns the groups of a
 * Mandant and SoftwareId that contain a given Land in abaLaendergruppenLaender. Upsert picks
 * insert or update by whether LandgruppeId is still 0.
 */
using System.Collections.Generic;
using Renlarex.OfficeLine.Engine;
using belnetor.Shared.Data;
using belnetor.Sage100.Integration.Entities;

namespace belnetor.Sage100.Integration.Data
{
    public static class LaendergruppenData
    {
        private const string Table = "abaLaendergruppen";

        /// <summary>
        /// These columns are left out of the generated insert and update; the insert reads the new
        /// LandgruppeId back instead.
        /// </summary>
        private const string ReadonlyProperties = "LandgruppeId, Timestamp";

        private const string ItemClause = "LandgruppeId = @LandgruppeId";

        private const string LaenderAndSoftwareClause = @" abaLaendergruppen.Mandant = @Mandant AND abaLaendergruppen.SoftwareId = @SoftwareId AND abaLaendergruppen.LandgruppeId IN ( SELECT LandgruppeId FROM abaLaendergruppenLaender " +
                                                        @" WHERE Mandant = @Mandant AND Land = @Land )";

        private static readonly string SelectStatementItem = SqlBuilder.GetSqlSelectString(new LaendergruppenItem(), Table, ItemClause);

        private static readonly string SelectStatementLaenderAndSoftware = SqlBuilder.GetSqlSelectString(new LaendergruppenItem(), Table, LaenderAndSoftwareClause);

        /// <summary>
        /// SCOPE_IDENTITY, run in the same batch, returns the identity the insert just created, and
        /// Insert reads it as a scalar.
        /// </summary>
        private static readonly string InsertStatement = SqlBuilder.GetSqlInsertString(new LaendergruppenItem(), Table, null, ReadonlyProperties) + "; SELECT SCOPE_IDENTITY();";

        private static readonly string UpdateStatement = SqlBuilder.GetSqlUpdateString(new LaendergruppenItem(), Table, ItemClause, ReadonlyProperties);

        public static LaendergruppenItem GetItem(Mandant man, int landgruppeId)
        {
            var parameters = new { LandgruppeId = landgruppeId };
            // Returns null when no row has that LandgruppeId.
            var result = man.MainDevice.QueryFirstOrDefault<LaendergruppenItem>(SelectStatementItem, parameters);
            return result;
        }

        public static IEnumerable<LaendergruppenItem> GetListByLand(Mandant man, string land, int softwareId)
        {
            var parameters = new { Mandant = man.Id, Land = land, SoftwareId = softwareId };
            var result = man.MainDevice.Query<LaendergruppenItem>(SelectStatementLaenderAndSoftware, parameters);
            return result;
        }

        public static void Upsert(Mandant man, LaendergruppenItem item)
        {
            // A LandgruppeId of 0 means the item is not stored yet; for example a new item with id
            // 0 is inserted and receives its id, and a later Upsert of the same item updates it.
            if (item.LandgruppeId == 0)
                Insert(man, item);
            else
                Update(man, item);
        }

        public static void Insert(Mandant man, LaendergruppenItem item)
        {
            // The new id is written back into the item, which is what sends a second Upsert of the
            // same item to Update.
            item.LandgruppeId = man.MainDevice.ExecuteScalar<int>(InsertStatement, item);
        }

        public static void Update(Mandant man, LaendergruppenItem item)
        {
            man.MainDevice.Execute(UpdateStatement, item);
        }
    }
}
