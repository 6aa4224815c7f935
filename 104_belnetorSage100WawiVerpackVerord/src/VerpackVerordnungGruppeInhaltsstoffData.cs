/*
 * Reads and deletes the content rows of a group for one client; each row read is completed with
 * its matching Inhaltsstoff item.
 */
using System.Collections.Generic;

using belnetor.Sage100.Integration.Data;
using Renlarex.OfficeLine.Engine;

namespace belnetor.Sage100.Wawi.VerpackVerordnung
{
    public static class VerpackVerordnungGruppeInhaltsstoffData
    {
        public const string Table = "abaVerpackVerordnungGruppenInhaltsstoffe";
        private const string _clause = "Mandant = @Mandant and Gruppe = @Gruppe";

        public static IEnumerable<VerpackVerordnungGruppeInhaltsstoffItem> Get(Mandant mandant, string gruppe)
        {
            var sql = "select * from abaVerpackVerordnungGruppenInhaltsstoffe with (readuncommitted) where Mandant = @Mandant and Gruppe = @Gruppe";
            var result = GenericDeviceDapper.Query<VerpackVerordnungGruppeInhaltsstoffItem>(mandant.MainDevice, sql, new { Mandant = mandant.Id, Gruppe = gruppe });
            // InhaltsstoffData.Get runs with its default aktiv = true, so a row pointing at an
            // inactive or missing Inhaltsstoff gets a null InhaltsstoffItem, while the row itself
            // is still returned.
            foreach (var r in result)
                r.InhaltsstoffItem = InhaltsstoffData.Get(mandant, r.Inhaltsstoff);

            return result;
        }

        /// <summary>
        /// Removes every content row of the group in one statement.
        /// </summary>
        public static void Delete(Mandant mandant, string gruppe)
        {
            var sql = "delete from abaVerpackVerordnungGruppenInhaltsstoffe where Mandant = @Mandant and Gruppe = @Gruppe";
            GenericDeviceDapper.Execute(mandant.MainDevice, sql, new { Mandant = mandant.Id, Gruppe = gruppe });
        }
    }
}
