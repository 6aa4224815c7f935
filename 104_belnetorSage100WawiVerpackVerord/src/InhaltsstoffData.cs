/*
 * Reads and deletes Inhaltsstoff rows for one client on the client's main device. Both Get
 * overloads build a select and, by default, restrict it to active rows. Each found item is then
 * passed to LoadDetails, which fills its Artikel and Laender lists, so a returned item arrives
 * with its details attached.
 */
using System.Collections.Generic;

using belnetor.Sage100.Integration.Data;
using Renlarex.OfficeLine.Engine;

namespace belnetor.Sage100.Wawi.VerpackVerordnung
{
    public static class InhaltsstoffData
    {
        public const string Table = "abaVerpackVerordnungInhaltsstoffe";
        private const string _clause = "Mandant = @Mandant and Inhaltsstoff = @Inhaltsstoff";

        public static IEnumerable<InhaltsstoffItem> Get(Mandant mandant, bool aktiv = true)
        {
            var sql = "select * from abaVerpackVerordnungInhaltsstoffe with (readuncommitted) where Mandant = @Mandant";
            // Active rows are stored with Aktiv = -1, so with the default aktiv = true inactive
            // entries are left out, and the single-item Get returns null for them.
            if (aktiv)
                sql += " and Aktiv = -1";
            var result = GenericDeviceDapper.Query<InhaltsstoffItem>(mandant.MainDevice, sql, new { Mandant = mandant.Id });

            foreach (var i in result)
                LoadDetails(mandant, i);

            return result;
        }

        public static InhaltsstoffItem Get(Mandant mandant, string inhaltsstoff, bool aktiv = true)
        {
            var sql = "select * from abaVerpackVerordnungInhaltsstoffe with (readuncommitted) where Mandant = @Mandant and Inhaltsstoff = @Inhaltsstoff";
            if (aktiv)
                sql += " and Aktiv = -1";
            var result = GenericDeviceDapper.QueryFirstOrDefault<InhaltsstoffItem>(mandant.MainDevice, sql, new { Mandant = mandant.Id, Inhaltsstoff = inhaltsstoff });
            // Details are loaded only when a row was found, so callers must handle a null result
            // for an unknown or inactive key.
            if (result != null)
                LoadDetails(mandant, result);
            return result;
        }

        public static void Delete(Mandant mandant, string inhaltsstoff)
        {
            var sql = "delete from abaVerpackVerordnungInhaltsstoffe where Mandant = @Mandant and Inhaltsstoff = @Inhaltsstoff";
            GenericDeviceDapper.Execute(mandant.MainDevice, sql, new { Mandant = mandant.Id, Inhaltsstoff = inhaltsstoff });
        }

        private static void LoadDetails(Mandant mandant, InhaltsstoffItem item)
        {
            item.Artikel.AddRange(InhaltsstoffArtikelData.Get(mandant, item.Inhaltsstoff));
            item.Laender.AddRange(InhaltsstoffLandData.Get(mandant, item.Inhaltsstoff));
        }
    }
}
