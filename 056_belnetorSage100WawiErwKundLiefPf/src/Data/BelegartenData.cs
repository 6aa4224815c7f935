/*
 * Reads, for one document type, whether the customer/supplier article check is switched on. The
 * entry kind chooses between the purchase and the sales document type table.
 */
using belnetor.Sage100.Integration.Data;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.OfficeLine.Wawi.Tools;

namespace belnetor.Sage100.Wawi.ErwKundLiefPflege.Data
{
    public static class BelegartenData
    {
        /// <summary>Prüfen, ob die Belegart Lieferanten-/Kundenartikelprüfung aktiv ist</summary>
        /// <returns></returns>
        public static bool BelegartMitKundenLieferantenArtikelPruefen(Mandant man, string kennzeichen, Erfassungsart erfassungsart)
        {
            // ISNULL maps an unset flag to 0, so a null column reads as false rather than as a
            // null scalar.
            var sql = "SELECT ISNULL(USER_KundenLiefArtikelPruefen, 0) ";
            if (erfassungsart == Erfassungsart.EK)
                sql += " FROM KHKEKBelegarten";
            else
                sql += " FROM KHKVKBelegarten";

            sql += " WHERE Kennzeichen = @Kennzeichen";

            var p = new
            {
                Kennzeichen = kennzeichen
            };

            return GenericDeviceDapper.ExecuteScalar<bool>(man.MainDevice, sql, p);
        }
    }
}
