/*
 * Decides whether an article is marked as a shipping-unit article by reading its user-defined
 * field USER_IstPalettenArtikel. The Mandant overload loads the article first and throws
 * OfficeLineException 25020 when the article is missing. The LagerplatzBuchung overload caches the
 * answer as an integer in the booking's GarritixProperties, so the article is read at most once
 * per booking.
 */
using belnetor.Sage100.Integration.Data;
using Dapper;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Wawi.LagerEngine;
using belnetor.Shared.Data;

namespace belnetor.Sage100.Wawi.RENROZO.Paletten.Helpers
{
    public static class PalettenHelper
    {
        #region Public Methods
        // PROTECTED REGION ID(68321253) START OverrideMembersRegion
        public static bool IstVersandeinheitenArtikel(Mandant mandant, string artikelnummer)
        {
            // A null, empty or whitespace-only article number returns false without reading the
            // database.
            if (string.IsNullOrWhiteSpace(artikelnummer))
                return false;

            // The article is loaded within the Mandant's current connection and transaction. A
            // null result becomes OfficeLineException 25020, not a false return.
            var artItem = ArtikelData.Get(mandant.MainDevice.RealConnection(), mandant.MainDevice.RealTransaction(), mandant.Id, artikelnummer, true)
                          ?? throw new OfficeLineException(25020, $"Artikel {artikelnummer} nicht gefunden.");

            return IstVersandeinheitenArtikel(artItem);
        }
        public static bool IstVersandeinheitenArtikel(ArtikelItem artItem)
        {
            return artItem.UserDefinedFields["USER_IstPalettenArtikel"].Value.ToBoolean();
        }
        public static bool GetVersandeinheitenArtikel(Mandant mandant,LagerplatzBuchung lagerbuchung)
        {
            // The key "belnetorIstVeArtikel" serves as a per-booking cache, holding 1 or 0 from
            // ToInt32. Once the key exists, later calls never re-read the article, even if the
            // booking's Artikelnummer changes.
            if (!lagerbuchung.GarritixProperties.ExistParameter("belnetorIstVeArtikel"))
                lagerbuchung.GarritixProperties.IntegerValues["belnetorIstVeArtikel"] = IstVersandeinheitenArtikel(mandant, lagerbuchung.Artikelnummer).ToInt32();
            
            // The answer is read back from the cache on every call, including the first one, so
            // the method always returns the stored value.
            return lagerbuchung.GarritixProperties.IntegerValues["belnetorIstVeArtikel"].ToBoolean();
        }
        #endregion
    }
}
