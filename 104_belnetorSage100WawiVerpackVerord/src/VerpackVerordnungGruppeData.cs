/*
 * Reads and deletes group rows for one client. Each Get selects groups, by default only active
 * ones (Aktiv = -1), and passes every found group to LoadDetails. LoadDetails fills the group's
 * Artikel and Inhaltsstoffe lists and points each child back to the group through Parent.
 */
using System.Collections.Generic;

using belnetor.Sage100.Integration.Data;
using Renlarex.OfficeLine.Engine;

namespace belnetor.Sage100.Wawi.VerpackVerordnung
{
    public static class VerpackVerordnungGruppeData
    {
        public const string Table = "abaVerpackVerordnungGruppen";
        private const string _clause = "Mandant = @Mandant and Gruppe = @Gruppe";

        public static IEnumerable<VerpackVerordnungGruppeItem> Get(Mandant mandant, bool aktiv = true)
        {
            var sql = "select * from abaVerpackVerordnungGruppen with (readuncommitted) where Mandant = @Mandant";
            if (aktiv)
                sql += " and Aktiv = -1";
            var result = GenericDeviceDapper.Query<VerpackVerordnungGruppeItem>(mandant.MainDevice, sql, new { Mandant = mandant.Id });

            foreach (var i in result)
                LoadDetails(mandant, i);

            return result;
        }

        public static VerpackVerordnungGruppeItem Get(Mandant mandant, string gruppe, bool aktiv = true)
        {
            var sql = "select * from abaVerpackVerordnungGruppen with (readuncommitted) where Mandant = @Mandant and Gruppe = @Gruppe";
            if (aktiv)
                sql += " and Aktiv = -1";
            var result = GenericDeviceDapper.QueryFirstOrDefault<VerpackVerordnungGruppeItem>(mandant.MainDevice, sql, new { Mandant = mandant.Id, Gruppe = gruppe });
            if (result != null)
                LoadDetails(mandant, result);
            return result;
        }

        public static void Delete(Mandant mandant, string inhaltsstoff)
        {
            var sql = "delete from abaVerpackVerordnungGruppen where Mandant = @Mandant and Gruppe = @Gruppe";
            GenericDeviceDapper.Execute(mandant.MainDevice, sql, new { Mandant = mandant.Id, Gruppe = inhaltsstoff });
        }

        /// <summary>
        /// Every content row loaded here triggers its own InhaltsstoffData.Get, which in turn loads
        /// article and country details. For example, a group with 3 content rows causes 3 such
        /// lookups on top of the two list reads. Parent is assigned after AddRange, across each
        /// list as a whole.
        /// </summary>
        private static void LoadDetails(Mandant mandant, VerpackVerordnungGruppeItem item)
        {
            item.Artikel.AddRange(VerpackVerordnungGruppeArtikelData.Get(mandant, item.Gruppe));
            item.Artikel.ForEach(g => g.Parent = item);
            item.Inhaltsstoffe.AddRange(VerpackVerordnungGruppeInhaltsstoffData.Get(mandant, item.Gruppe));
            item.Inhaltsstoffe.ForEach(g => g.Parent = item);
        }
    }
}
