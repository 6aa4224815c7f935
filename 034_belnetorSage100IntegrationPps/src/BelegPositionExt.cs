/*
 * Article lookup for a single order position, used only for positions whose resource type is "MA",
 * where the resource number is the article number. The article is cached under
 * "belnetorArtikelItem" in the position's GARRITIXProperties and loaded again when the resource
 * number changes. The variant is not cached and is looked up from the article on every call.
 * GetMengenCalculator builds a quantity calculator from the resolved article.
 */
using System.Linq;
using belnetor.Sage100.Integration.Data;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Pps.Fertigungsauftrag;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Wawi.LagerEngine;
using Renlarex.OfficeLine.Wawi.Tools;
using Renlarex.OfficeLine.Data.Entities.Main;
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.Integration.Standort;
using belnetor.Shared.Data;
using ArtikelItem = belnetor.Shared.Data.ArtikelItem;

namespace belnetor.Sage100.Integration.Pps
{
    public static class BelegPositionExt
    {
        /// <summary>
        /// Null for any position that is not an "MA" resource or whose article cannot be loaded.
        /// </summary>
        public static MengenCalculator GetMengenCalculator(this BelegPosition belPos, Mandant man)
        {
            var artikelItem = belPos.ArtikelItem(man);
            if (artikelItem == null) return null;

            return new MengenCalculator(artikelItem.Basismengeneinheit, 
                artikelItem.DezimalstellenBasis, artikelItem.Lagermengeneinheit,
                artikelItem.UmrechnungsFaktorLME, artikelItem.DezimalstellenLager,
                artikelItem.Verkaufsmengeneinheit, artikelItem.UmrechnungsfaktorVK,
                artikelItem.DezimalstellenVK,
                artikelItem.VerpackungseinheitVK,
                artikelItem.UmrechnungsfaktorVPVK,
                artikelItem.DezimalstellenVK, artikelItem.ColliMengeArt);
        }

        public static ArtikelItem ArtikelItem(this BelegPosition pos, Mandant man)
        {
            // Other resource types return null before the cache is read or written.
            if (pos.RessourceTyp != "MA")
                return null;

            var artikelItem = pos.GARRITIXProperties.ExistParameter("belnetorArtikelItem")
                ? pos.GARRITIXProperties.ObjectValues["belnetorArtikelItem"] as ArtikelItem
                : null;

            if (artikelItem == null)
                artikelItem = ArtikelData.Get(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(),
                    man.Id, pos.RessourceNummer, true);

            // A failed first load returns without writing the cache.
            if (artikelItem == null)
                return null;
            
            // Example: cached "A-100" and RessourceNummer now "A-200", so the article is reloaded.
            // If that reload yields null, the null is stored and returned.
            if (artikelItem.Artikelnummer != pos.RessourceNummer)
                artikelItem = ArtikelData.Get(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(),
                    man.Id, pos.RessourceNummer, true);

            pos.GARRITIXProperties.ObjectValues["belnetorArtikelItem"] = artikelItem;

            return artikelItem;
        }

        public static ArtikelVariantItem ArtikelVariant(this BelegPosition pos, Mandant man)
        {
            var artikelItem = pos.ArtikelItem(man);
            if (artikelItem == null) return null;

            // The result is null when no variant matches the position's handle.
            return artikelItem.Varianten.FirstOrDefault(v => v.AuspraegungID == pos.AuspraegungsHandle);
        }
    }
}
