/*
 * Thin wrappers that read master data for one Mandant: an article by number, the country groups
 * for a country and a Kontokorrent account. Each uses a different access path of the Mandant's
 * main device.
 */
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Entities;
using belnetor.Shared.Data;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Data.Entities.Main;
using Renlarex.OfficeLine.Engine;
using System.Collections.Generic;
using ArtikelItem = belnetor.Shared.Data.ArtikelItem;

namespace belnetor.Sage100.Wawi.ErwKundLiefPflege.Data
{
    public static class StammdatenData
    {
        public static ArtikelItem GetArtikel(Mandant mandant, string artikelnummer)
        {
            // The article read runs on the device's real connection and its current transaction,
            // so it sees changes already made in that transaction.
            System.Data.IDbConnection connection = mandant.MainDevice.RealConnection();
            System.Data.IDbTransaction transaction = mandant.MainDevice.RealTransaction();

            return ArtikelData.Get(connection, transaction, mandant.Id, artikelnummer, true);
        }

        public static IEnumerable<LaendergruppenItem> GetLaendergruppen(Mandant mandant, string land)
        {
            // The module's security app id (SecurityApps.ErwKundLiefPflege, 42) is cast to int and
            // passed along with the country.
            return LaendergruppenData.GetListByLand(mandant, land, (int)Konstanten.Security.SecurityApps.ErwKundLiefPflege);
        }

        public static KontokorrentItem GetKonto(Mandant mandant, string kto)
        {
            return mandant.MainDevice.Entities.Kontokorrent.GetItem(kto, mandant.Id);
        }
    }
}
