/*
 * Reads and deletes the article rows assigned to a group for one client on the client's main
 * device.
 */
using System.Collections.Generic;

using Renlarex.OfficeLine.Engine;

using belnetor.Sage100.Integration.Data;

namespace belnetor.Sage100.Wawi.VerpackVerordnung
{
    public static class VerpackVerordnungGruppeArtikelData
    {
        public const string Table = "abaVerpackVerordnungGruppenArtikel";
        private const string _clause = "Mandant = @Mandant and Gruppe = @Gruppe";

        public static IEnumerable<VerpackVerordnungGruppeArtikelItem> Get(Mandant mandant, string gruppe, bool vererbung = true)
        {
            var sql = "select * from abaVerpackVerordnungGruppenArtikel with (readuncommitted) where Mandant = @Mandant and Gruppe = @Gruppe";
            // Inheriting rows are stored with Vererbung = -1.
            // VerpackVerordnungGruppeData.LoadDetails relies on the default true, so a loaded
            // group lists only those articles.
            if (vererbung)
                sql += " and Vererbung = -1";
            return GenericDeviceDapper.Query<VerpackVerordnungGruppeArtikelItem>(mandant.MainDevice, sql, new { Mandant = mandant.Id, Gruppe = gruppe });
        }

        /// <summary>
        /// Removes every article row of the group in one statement, not a single assignment.
        /// </summary>
        public static void Delete(Mandant mandant, string gruppe)
        {
            var sql = "delete from abaVerpackVerordnungGruppenArtikel where Mandant = @Mandant and Gruppe = @Gruppe";
            GenericDeviceDapper.Execute(mandant.MainDevice, sql, new { Mandant = mandant.Id, Gruppe = gruppe });
        }
    }
}
