/*
 * Converts quantities between an article's base unit and its storage, sales and packaging units.
 * It holds a name, a conversion factor and a decimal-place count for each unit slot, filled from a
 * pallet position, an article, an MDE document line or explicit values. GetMengenItem resolves a
 * requested unit type to one slot and falls back to a coarser slot when the requested unit has no
 * name. GetMenge and GetMengeBasis pass that slot's factor and decimal places to
 * ArtikelMengen.Transform. GetMengeArts lists the distinct units that can be offered.
 */
using System;
using System.Collections.Generic;
using belnetor.Extensions.Data;
using belnetor.Extensions.Data.FromSage;

namespace belnetor.Mde.Next.Data
{
    public class MengenCalculator
    {
        /// <summary>
        /// Each slot keeps a unit name (Me), a factor (Umrechnung) and decimal places (Nks). The
        /// base slot has no factor property because GetMengenItem always uses 1 for it.
        /// </summary>
        public short MengeBasisNks { get; set; }
        public string MengeBasisMe { get; set; }
        public decimal MengeLagerUmrechnung { get; set; }
        public short MengeLagerNks { get; set; }
        public string MengeLagerMe { get; set; }
        public decimal MengeVkUmrechnung { get; set; }
        public short MengeVkNks { get; set; }
        public string MengeVkMe { get; set; }
        public decimal MengeVpUmrechnung { get; set; }
        public short MengeVpNks { get; set; }
        public string MengeVpMe { get; set; }

        /// <summary>
        /// Passes false as the direction flag to ArtikelMengen.Transform. GetMengeBasis differs
        /// from this helper only in that flag.
        /// </summary>
        public static decimal GetMenge(decimal mengeBasis, decimal umrechnungsFaktor, short nks,
                                       short rundungsart = 0)
        {
            return ArtikelMengen.Transform(mengeBasis, umrechnungsFaktor, false, nks, rundungsart);
        }

        /// <summary>
        /// Same arguments as GetMenge, but passes true as the direction flag to
        /// ArtikelMengen.Transform.
        /// </summary>
        public static decimal GetMengeBasis(decimal mengeBasis, decimal umrechnungsFaktor, short nks,
                                            short rundungsart = 0)
        {
            return ArtikelMengen.Transform(mengeBasis, umrechnungsFaktor, true, nks, rundungsart);
        }

        /// <summary>
        /// Maps the pallet position's stored unit columns onto the slots. The EK columns of the
        /// position are not read.
        /// </summary>
        public MengenCalculator(PalettenPosItem palPos) : this(
                                                               palPos.MengeBasisEinheit, palPos.MengeBasisNKS,
                                                               palPos.MengeLagerEinheit, palPos.MengeLagerUmrechnung,
                                                               palPos.MengeLagerNKS, palPos.MengeVKEinheit,
                                                               palPos.MengeVKUmrechnung, palPos.MengeVKNKS,
                                                               palPos.MengeVPEinheit, palPos.MengeVPUmrechnung,
                                                               palPos.MengeVKNKS)
        {
        }

        /// <summary>
        /// Maps the article's unit master data onto the slots through the general constructor,
        /// which replaces zero or missing factors with 1.
        /// </summary>
        public MengenCalculator(ArtikelItem artikel) : this(
                                                            artikel.Basismengeneinheit, artikel.DezimalstellenBasis,
                                                            artikel.Lagermengeneinheit, artikel.UmrechnungsFaktorLME,
                                                            artikel.DezimalstellenLager, artikel.Verkaufsmengeneinheit,
                                                            artikel.UmrechnungsfaktorVK, artikel.DezimalstellenVK,
                                                            artikel.VerpackungseinheitVK,
                                                            artikel.UmrechnungsfaktorVPVK, artikel.DezimalstellenVK)
        {
        }

        /// <summary>
        /// Units of the line's article when it has one; the line's own unit (Mengeneinheit,
        /// MengeUmrechnung, MengeNKS) then stands for its MengeArt, as it was stored with the line.
        /// </summary>
        public MengenCalculator(MdeBelegPosition pos) : this(
                                                             pos.MengeBasiseinheit, pos.MengeBasisNKS,
                                                             null, null, null, null, null, null, null, null, null)
        {
            // The article's units are copied first, so the line's own unit below can override
            // exactly one slot. Without an article, the storage, sales and packaging slots keep
            // null names, factor 1 and 0 decimal places from the chained constructor.
            if (pos.ArtikelItem != null)
            {
                var art = new MengenCalculator(pos.ArtikelItem);
                MengeLagerMe = art.MengeLagerMe; MengeLagerUmrechnung = art.MengeLagerUmrechnung; MengeLagerNks = art.MengeLagerNks;
                MengeVkMe = art.MengeVkMe; MengeVkUmrechnung = art.MengeVkUmrechnung; MengeVkNks = art.MengeVkNks;
                MengeVpMe = art.MengeVpMe; MengeVpUmrechnung = art.MengeVpUmrechnung; MengeVpNks = art.MengeVpNks;
            }
            if (string.IsNullOrWhiteSpace(pos.Mengeneinheit))
                return;

            // A missing or zero factor on the line becomes 1, matching the rule the general
            // constructor applies.
            var umrechnung = pos.MengeUmrechnung.GetValueOrDefault() == decimal.Zero ? decimal.One : pos.MengeUmrechnung.GetValueOrDefault();
            var nks = pos.MengeNKS.GetValueOrDefault();
            // For MengeArt Basis, or any value not listed, no slot is overridden and the line's
            // unit is ignored.
            switch (pos.MengeArt)
            {
                case ArtikelMengenart.Lager:
                    MengeLagerMe = pos.Mengeneinheit; MengeLagerUmrechnung = umrechnung; MengeLagerNks = nks;
                    break;
                case ArtikelMengenart.Verkauf:
                    MengeVkMe = pos.Mengeneinheit; MengeVkUmrechnung = umrechnung; MengeVkNks = nks;
                    break;
                case ArtikelMengenart.VerkaufsVerpackung:
                    // The packaging factor counts in sales units (see GetMengenItem).
                    MengeVpMe = pos.Mengeneinheit; MengeVpUmrechnung = umrechnung / MengeVkUmrechnung; MengeVkNks = nks;
                    break;
            }
        }

        /// <summary>
        /// Unit names are kept exactly as given, including null. A null or zero factor becomes 1
        /// and null decimal places become 0. Example: umrechnungLager null gives
        /// MengeLagerUmrechnung 1.
        /// </summary>
        public MengenCalculator(string basisMe, short? nksBasis,
                                string lagerMe, decimal? umrechnungLager, short? nksLager,
                                string vkMe, decimal? umrechnungVk, short? nksVk,
                                string vpMe, decimal? umrechnungVp, short? nksVP)
        {
            MengeBasisMe = basisMe;
            MengeLagerMe = lagerMe;
            MengeVkMe = vkMe;
            MengeVpMe = vpMe;

            MengeBasisNks = nksBasis.GetValueOrDefault();

            // Keeping every factor non-zero lets GetMengenItem and the MdeBelegPosition
            // constructor multiply and divide by these values without a zero check.
            MengeLagerUmrechnung = umrechnungLager.GetValueOrDefault() == decimal.Zero
                                       ? decimal.One
                                       : umrechnungLager.GetValueOrDefault();
            MengeLagerNks = nksLager.GetValueOrDefault();

            MengeVkUmrechnung = umrechnungVk.GetValueOrDefault() == decimal.Zero
                                    ? decimal.One
                                    : umrechnungVk.GetValueOrDefault();
            MengeVkNks = nksVk.GetValueOrDefault();

            MengeVpUmrechnung = umrechnungVp.GetValueOrDefault() == decimal.Zero
                                    ? decimal.One
                                    : umrechnungVp.GetValueOrDefault();
            MengeVpNks = nksVP.GetValueOrDefault();
        }


        /// <summary>
        /// Resolves the slot through GetMengenItem, so a unit type without a unit name converts
        /// with the fallback slot's factor. The result is rounded to that slot's decimal places.
        /// roundUp true passes rounding mode 1, otherwise 0.
        /// </summary>
        public decimal GetMenge(decimal mengeBasis, ArtikelMengenart mengeart, bool roundUp = false)
        {
            var umr = GetMengenItem(mengeart);
            return ArtikelMengen.Transform(mengeBasis, umr.Umrechnung, false, umr.Nks,
                                           roundUp ? Convert.ToInt16(1) : Convert.ToInt16(0));
        }

        /// <summary>
        /// The factor comes from the resolved slot, but the result is rounded to the base unit's
        /// decimal places, because the output is a base quantity.
        /// </summary>
        public decimal GetMengeBasis(decimal menge, ArtikelMengenart mengeart, bool roundUp = false)
        {
            var umr = GetMengenItem(mengeart);
            return ArtikelMengen.Transform(menge, umr.Umrechnung, true, MengeBasisNks,
                                           roundUp ? Convert.ToInt16(1) : Convert.ToInt16(0));
        }

        /// <summary>
        /// The returned Mengeart names the slot actually used, so a caller can tell when a fallback
        /// happened.
        /// </summary>
        public MengenartItem GetMengenItem(ArtikelMengenart mengeart)
        {
            switch (mengeart)
            {
                case ArtikelMengenart.Basis:
                    return new MengenartItem()
                           {
                                                   Mengeart=mengeart, 
                                                   Me = MengeBasisMe,
                                                   Umrechnung = decimal.One,
                                                   Nks = MengeBasisNks
                           };

                // A storage or sales type without a unit name falls back to the base slot with
                // factor 1.
                case ArtikelMengenart.Lager:
                    if (!String.IsNullOrWhiteSpace(MengeLagerMe))
                        return new MengenartItem()
                               {
                                                       Mengeart = mengeart,
                                                       Me = MengeLagerMe,
                                                       Umrechnung = MengeLagerUmrechnung,
                                                       Nks = MengeLagerNks
                               };
                    else
                        return new MengenartItem()
                               {
                                                       Mengeart = ArtikelMengenart.Basis, 
                                                       Me = MengeBasisMe,
                                                       Umrechnung = decimal.One,
                                                       Nks = MengeBasisNks
                               };

                case ArtikelMengenart.Verkauf:
                    if (!String.IsNullOrWhiteSpace(MengeVkMe))
                        return new MengenartItem()
                               {
                                                       Mengeart = mengeart,
                                                       Me = MengeVkMe,
                                                       Umrechnung = MengeVkUmrechnung,
                                                       Nks = MengeVkNks
                               };
                    else
                        return new MengenartItem()
                               {
                                                       Mengeart = ArtikelMengenart.Basis, 
                                                       Me = MengeBasisMe,
                                                       Umrechnung = decimal.One,
                                                       Nks = MengeBasisNks
                               };
                // The packaging factor is the sales factor times the packaging factor. Example: 6
                // base units per sale and 4 sales units per package give 24. Without a packaging
                // unit it falls back to sales, and without that to base.
                case ArtikelMengenart.VerkaufsVerpackung:
                    if (!String.IsNullOrWhiteSpace(MengeVpMe))
                        return new MengenartItem()
                               {
                                                       Mengeart = mengeart, 
                                                       Me = MengeVpMe,
                                                       Umrechnung = MengeVkUmrechnung * MengeVpUmrechnung,
                                                       Nks = MengeVkNks
                               };
                    else if (!String.IsNullOrWhiteSpace(MengeVkMe))
                        return new MengenartItem()
                               {
                                                       Mengeart = ArtikelMengenart.Verkauf, 
                                                       Me = MengeVkMe,
                                                       Umrechnung = MengeVkUmrechnung,
                                                       Nks = MengeVkNks
                               };
                    else
                        return new MengenartItem()
                               {
                                                       Mengeart = ArtikelMengenart.Basis, 
                                                       Me = MengeBasisMe,
                                                       Umrechnung = decimal.One,
                                                       Nks = MengeBasisNks
                               };
                // Only Basis, Lager, Verkauf and VerkaufsVerpackung are handled. Any other value
                // throws ArgumentOutOfRangeException.
                default:
                    throw new ArgumentOutOfRangeException(nameof(mengeart), "Mengeart nicht korrekt nicht definiert.");
            }
        }

        /// <summary>
        /// The order is base, storage, sales, packaging. Because fallbacks return an existing
        /// slot's unit name, missing units are skipped rather than listed twice. Example: base
        /// "Stk", no storage unit, sales "Karton", no packaging unit gives Stk and Karton.
        /// </summary>
        public IEnumerable<MengenartItem> GetMengeArts()
        {
            List<MengenartItem> mengenart = new List<MengenartItem>();
            mengenart.Add(GetMengenItem(ArtikelMengenart.Basis));

            var ma = GetMengenItem(ArtikelMengenart.Lager);
            // Units are compared by lower-cased name, so "Stk" and "STK" count as the same unit
            // and only the first one is kept.
            if (!mengenart.Exists(a => a.Me.ToLower() == ma.Me.ToLower()))
                mengenart.Add(ma);

            ma = GetMengenItem(ArtikelMengenart.Verkauf);
            if (!mengenart.Exists(a => a.Me.ToLower() == ma.Me.ToLower()))
                mengenart.Add(ma);

            ma = GetMengenItem(ArtikelMengenart.VerkaufsVerpackung);
            if (!mengenart.Exists(a => a.Me.ToLower() == ma.Me.ToLower()))
                mengenart.Add(ma);

            return mengenart;
        }
    }
}
