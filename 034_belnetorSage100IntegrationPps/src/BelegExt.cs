/*
 * Extension methods that load article master data for a production-order document through
 * ArtikelData.Get and keep it in the document's GarritixProperties under two keys, one for the
 * article and one for the chosen variant. ArtikelItem does the work: it reads the cached article,
 * queries ELBELORPpsFaBelege when the document carries no article number, reloads on a number
 * mismatch and then writes both keys. ArtikelVariant tries the cached variant first and otherwise
 * goes through ArtikelItem. GetMengenCalculator builds a quantity calculator from the resolved
 * article's unit and decimal settings.
 */
using System;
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
    /// <summary>
    /// Extensions that resolve and cache article data for a production-order document in its
    /// GarritixProperties bag.
    /// </summary>
    public static class BelegExt
    {
        /// <summary>
        /// Returns null when no article resolves, so callers must check before converting
        /// quantities.
        /// </summary>
        public static MengenCalculator GetMengenCalculator(this Beleg beleg, Mandant man)
        {
            var artikelItem = beleg.ArtikelItem(man);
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

        /// <summary>
        /// Cached under "belnetorArtikelItem"; a cached item is replaced when its number differs from
        /// the document's article number, so a changed article is reloaded.
        /// </summary>
        public static ArtikelItem ArtikelItem(this Beleg beleg, Mandant man)
        {
            // The as cast gives null when the entry holds another type, which is then treated like
            // an empty cache and triggers a load.
            var artikelItem = beleg.GarritixProperties.ExistParameter("belnetorArtikelItem")
                ? beleg.GarritixProperties.ObjectValues["belnetorArtikelItem"] as ArtikelItem
                : null;

            // Item2 is the variant handle used at the end to pick the cached variant. It comes
            // from the document unless the query below replaces both values.
            var artikelnummerUndAuspraegungsHandle = new Tuple<string, int>(beleg.Artikelnummer, beleg.AuspraegungsHandle);
            
            if (artikelItem == null)
            {
                // The header table is read only when the cache is empty and the document has no
                // article number. It is read by tenant and document handle with a readuncommitted
                // hint, so rows not yet committed are also seen.
                if (string.IsNullOrWhiteSpace(artikelnummerUndAuspraegungsHandle.Item1))
                {
                    var sqlAfBel = "select b.Artikelnummer, b.AuspraegungId from ELBELORPpsFaBelege b with (readuncommitted) where Mandant = @Mandant and BelId = @BelId";
                    var r = man.MainDevice.QueryFirstOrDefault<dynamic>(sqlAfBel, new {
                        Mandant = man.Id,
                        BelId = beleg.BelegHandle
                    });

                    // With no row, the blank number stays in the tuple and ArtikelData.Get is
                    // still called with it. A null result from that call makes the method return
                    // null.
                    if (r != null)
                    {
                        artikelnummerUndAuspraegungsHandle = new Tuple<string, int>(r.Artikelnummer, r.AuspraegungId);
                    }
                }
                
                artikelItem = ArtikelData.Get(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(),
                man.Id, artikelnummerUndAuspraegungsHandle.Item1, true);

                if (artikelItem == null)
                    return null;
            }
           
            // Skipped when the document number is blank, so a cached item is then kept as is.
            // Example: cached "A-100", document now "A-200", so the article is loaded again for
            // "A-200".
            if (!string.IsNullOrWhiteSpace(artikelnummerUndAuspraegungsHandle.Item1) && artikelItem.Artikelnummer != artikelnummerUndAuspraegungsHandle.Item1)
                artikelItem = ArtikelData.Get(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(),
                    man.Id, artikelnummerUndAuspraegungsHandle.Item1, true);

            if (artikelItem == null)
                return null;

            // Both keys are overwritten on every successful call. The variant entry is null when
            // no variant has the handle.
            beleg.GarritixProperties.ObjectValues["belnetorArtikelItem"] = artikelItem;
            beleg.GarritixProperties.ObjectValues["belnetorArtikelVariantItem"] = artikelItem.Varianten.FirstOrDefault(b => b.AuspraegungID == artikelnummerUndAuspraegungsHandle.Item2);

            return artikelItem;
        }

        public static ArtikelVariantItem ArtikelVariant(this Beleg beleg, Mandant man)
        {
            // A cached variant is returned only while it matches the current AuspraegungsHandle
            // and the cached article matches the document's article number.
            var artikelVariantItem = beleg.GarritixProperties.ExistParameter("belnetorArtikelVariantItem")
                ? beleg.GarritixProperties.ObjectValues["belnetorArtikelVariantItem"] as ArtikelVariantItem
                : null;

            if (artikelVariantItem != null && artikelVariantItem.AuspraegungID == beleg.AuspraegungsHandle
                && (beleg.GarritixProperties.ObjectValues["belnetorArtikelItem"] as ArtikelItem)?.Artikelnummer == beleg.Artikelnummer)
                return artikelVariantItem;

            // ArtikelItem also refreshes the variant key, but with its own handle. That handle may
            // come from the header query, so the lookup below repeats the search with the
            // document's AuspraegungsHandle.
            var artikelItem = beleg.ArtikelItem(man);
            if (artikelItem == null) return null;

            artikelVariantItem = artikelItem.Varianten.FirstOrDefault(v => v.AuspraegungID == beleg.AuspraegungsHandle);

            // Overwrites what ArtikelItem stored, so the cached variant always matches the
            // document's own handle, even when it is null.
            beleg.GarritixProperties.ObjectValues["belnetorArtikelVariantItem"] = artikelVariantItem;


            return artikelVariantItem;
        }
    }
}
