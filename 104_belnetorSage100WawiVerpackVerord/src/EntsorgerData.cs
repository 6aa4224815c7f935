/*
 * Reads the Entsorger rows of one Mandant, without shared locks, and deletes them by key.
 * LoadDetails completes every row it reads: it fills the Inhaltsstoffe and Kontokorrente lists
 * from the two child data classes and points each child back at the row, so callers get a full
 * object graph.
 */
using belnetor.Sage100.Integration.Data;
using Renlarex.OfficeLine.Engine;
using System.Collections.Generic;

namespace belnetor.Sage100.Wawi.VerpackVerordnung
{
    /// <summary>
    /// Datenzugriff auf Entsorger.
    /// </summary>
    public static class EntsorgerData
    {
        public const string TableEntsorger = "abaVerpackVerordnungEntsorger";

        /// <summary>
        /// Key filter shared by the single-row read and Delete; both must supply the Mandant and
        /// Entsorger parameters.
        /// </summary>
        private const string _clause = "Mandant = @Mandant and Entsorger = @Entsorger";

        public static IEnumerable<EntsorgerItem> Get(Mandant mandant, bool aktiv = true)
        {
            string sql = $"select * " +
                         $"from {TableEntsorger} with (readuncommitted) " +
                         $"where Mandant = @Mandant";

            // With aktiv true, only rows whose Aktiv column holds -1 are returned; false drops the
            // filter and returns active and inactive rows alike.
            if (aktiv)
                sql += " and Aktiv = -1";

            var items = GenericDeviceDapper.Query<EntsorgerItem>(mandant.MainDevice,
                                                                 sql,
                                                                 new { Mandant = mandant.Id });

            // Each row costs two further queries, one per child table.
            foreach (var item in items)
                LoadDetails(mandant, item);

            return items;
        }

        public static EntsorgerItem Get(Mandant mandant, string entsorger)
        {
            string sql = $"select * " +
                         $"from {TableEntsorger} with (readuncommitted) " +
                         $"where {_clause}";

            var item = GenericDeviceDapper.QueryFirstOrDefault<EntsorgerItem>(mandant.MainDevice,
                                                                              sql,
                                                                              new { Mandant = mandant.Id,
                                                                                    Entsorger = entsorger });

            // When no row matches, the result is null and LoadDetails is skipped.
            if (item != null)
                LoadDetails(mandant, item);

            return item;
        }

        public static void Delete(Mandant mandant, string entsorger)
        {
            string sql = $"delete from {TableEntsorger} " +
                             $"where {_clause}";

            GenericDeviceDapper.Execute(mandant.MainDevice, sql, new { Mandant = mandant.Id,
                                                                       Entsorger = entsorger });
        }

        /// <summary>
        /// AddRange appends to the lists, so this expects items fresh from a query with empty
        /// lists; a second call on the same item would add its children again.
        /// </summary>
        private static void LoadDetails(Mandant mandant, EntsorgerItem item)
        {
            item.Inhaltsstoffe.AddRange(EntsorgerInhaltsstoffData.Get(mandant, item.Entsorger));
            // Parent links each child to the owning Entsorger object, which the child items cannot
            // learn from their own columns.
            item.Inhaltsstoffe.ForEach(x => x.Parent = item);

            item.Kontokorrente.AddRange(EntsorgerKtoData.Get(mandant, item.Entsorger));
            item.Kontokorrente.ForEach(x => x.Parent = item);
        }
    }
}
