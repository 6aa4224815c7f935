/*
 * Converts article quantities between the base unit and the storage, sales, packaging and purchase
 * units, and counts cartons. A MengenCalculator can be built from an ArtikelItem, from a base unit
 * plus a purchase unit, or from explicit unit values; any factor that is null or zero becomes 1.
 * GetMengenItem picks the factor, unit and decimals for a quantity kind. The instance GetMenge and
 * GetMengeBasis hand these to FromSage.ArtikelMengen.Transform, whose bool argument selects the
 * direction.
 */
using System;

namespace belnetor.Shared.Data
{
    /// <summary>
    /// Factor, decimal places and unit name for one quantity kind; GetMengenItem builds a fresh one
    /// on each call.
    /// </summary>
    public class MengenartItem
    {
        public decimal Umrechnung { get; set; }
        public short Nks { get; set; }
        public string Me { get; set; }
    }

    public class MengenCalculator
    {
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
        /// Quantity kind in which cartons are counted. The value -1, which the constructors without
        /// this argument set, means there is no carton unit.
        /// </summary>
        public FromSage.ArtikelMengenart ColliMengeArt { get; set; }

        /// <summary>
        /// Starts at 1 because only the purchase-unit constructor assigns it, so the other
        /// constructors leave a neutral factor.
        /// </summary>
        public decimal MengeEkUmrechnung { get; set; } = 1;
        public short MengeEkNks { get; set; }
        public string MengeEkMe { get; set; }


        /// <summary>
        /// Berechnet die Menge in der Zielmengeneinheit anhand der Basismenge
        /// </summary>
        /// <param name="mengeBasis">Basismenge.</param>
        /// <param name="umrechnungsFaktor">Der Umrechnungsfaktor.</param>
        /// <param name="nks">Die Nachkommastellen.</param>
        /// <param name="rundungsart">0=Kaufmännisch, 1=Auf, -1=Ab.</param>
        public static decimal GetMenge(decimal mengeBasis, decimal umrechnungsFaktor, short nks, short rundungsart = 0)
        {
            // Unlike the instance overloads, this overload passes rundungsart through unchanged,
            // so -1 (round down) is reachable.
            return FromSage.ArtikelMengen.Transform(mengeBasis, umrechnungsFaktor, false, nks, rundungsart);
        }

        /// <summary>
        /// Berechnet die Basismenge anhand der Menge in der Zielmengeneinheit
        /// </summary>
        /// <param name="mengeBasis">Menge in der Zielmengeneinheit.</param>
        /// <param name="umrechnungsFaktor">Der Umrechnungsfaktor.</param>
        /// <param name="nks">Die Nachkommastellen.</param>
        /// <param name="rundungsart">0=Kaufmännisch, 1=Auf, -1=Ab.</param>
        public static decimal GetMengeBasis(decimal mengeBasis, decimal umrechnungsFaktor, short nks, short rundungsart = 0)
        {
            return FromSage.ArtikelMengen.Transform(mengeBasis, umrechnungsFaktor, true, nks, rundungsart);
        }

        /// <summary>
        /// Passes DezimalstellenVK for both the sales and the packaging decimals, along with the
        /// article's carton kind. A null artikel throws while the arguments are built.
        /// </summary>
        public MengenCalculator(ArtikelItem artikel)
            : this(
            artikel.Basismengeneinheit, artikel.DezimalstellenBasis, artikel.Lagermengeneinheit, artikel.UmrechnungsFaktorLME, artikel.DezimalstellenLager,
            artikel.Verkaufsmengeneinheit, artikel.UmrechnungsfaktorVK, artikel.DezimalstellenVK,
            artikel.VerpackungseinheitVK, artikel.UmrechnungsfaktorVPVK, artikel.DezimalstellenVK, artikel.ColliMengeArt)
        {
        }

        /// <summary>Base unit and purchase unit (quantity kind AK_mengeneinheit), as a disposition line has them.</summary>
        public MengenCalculator(string basisMe, short? nksBasis, string ekMe, decimal? umrechnungEk, short? nksEk)
            : this(basisMe, nksBasis, null, null, null, null, null, null, null, null, null)
        {
            // The chained call passes null for storage, sales and packaging, so their factors
            // become 1, their units null and the carton kind -1. Only the purchase unit is filled
            // in here.
            MengeEkMe = ekMe;
            MengeEkUmrechnung = (umrechnungEk ?? 0) == decimal.Zero ? 1 : umrechnungEk ?? 0;
            MengeEkNks = nksEk ?? 0;
        }

        /// <summary>
        /// Supplies -1 as the carton kind, which GetCollAnzahl treats as having no carton unit.
        /// </summary>
        public MengenCalculator(string basisMe, short? nksBasis,
            string lagerMe, decimal? umrechnungLager, short? nksLager,
            string vkMe, decimal? umrechnungVk, short? nksVk,
            string vpMe, decimal? umrechnungVp, short? nksVP)
            : this(basisMe, nksBasis, lagerMe, umrechnungLager, nksLager, vkMe, umrechnungVk, nksVk, vpMe, umrechnungVp, nksVP, (FromSage.ArtikelMengenart)(-1))
        {
        }

        public MengenCalculator(string basisMe, short? nksBasis,
            string lagerMe, decimal? umrechnungLager, short? nksLager,
            string vkMe, decimal? umrechnungVk, short? nksVk,
            string vpMe, decimal? umrechnungVp, short? nksVP,
            FromSage.ArtikelMengenart colliMengeArt)
        {
            this.MengeBasisMe = basisMe;
            this.MengeLagerMe = lagerMe;
            this.MengeVkMe = vkMe;
            this.MengeVpMe = vpMe;

            this.MengeBasisNks = nksBasis ?? 0;

            // A null or zero factor becomes 1, so a missing factor acts as one-to-one instead of
            // zero: null gives 1, 0 gives 1, and 2.5 stays 2.5.
            this.MengeLagerUmrechnung = (umrechnungLager ?? 0) == decimal.Zero ? 1 : umrechnungLager ?? 0;
            this.MengeLagerNks = nksLager ?? 0;

            this.MengeVkUmrechnung = (umrechnungVk ?? 0) == decimal.Zero ? 1 : umrechnungVk ?? 0;
            this.MengeVkNks = nksVk ?? 0;

            this.MengeVpUmrechnung = (umrechnungVp ?? 0) == decimal.Zero ? 1 : umrechnungVp ?? 0;
            this.MengeVpNks = nksVP ?? 0;

            this.ColliMengeArt = colliMengeArt;
        }


        /// <summary>
        /// Berechnet die Menge in der Zielmengeneinheit anhand der Basismenge
        /// </summary>
        /// <param name="mengeBasis">Basismenge.</param>
        /// <param name="roundUp">true: Aufrunden, false: Kaufmännisch Runden.</param>
        public decimal GetMenge(decimal mengeBasis, FromSage.ArtikelMengenart mengeart, bool roundUp = false)
        {
            var mengenItem = GetMengenItem(mengeart);
            // roundUp maps to rundungsart 1 (up) or 0 (commercial). The result is rounded to the
            // target kind's decimals.
            return FromSage.ArtikelMengen.Transform(mengeBasis, mengenItem.Umrechnung, false, mengenItem.Nks, Convert.ToInt16(roundUp ? 1 : 0));
        }

        public decimal GetMengeBasis(decimal menge, FromSage.ArtikelMengenart mengeart, bool roundUp = false)
        {
            var mengenItem = GetMengenItem(mengeart);
            // Rounds to the base unit's decimals rather than the source kind's, because the result
            // is a base quantity.
            return FromSage.ArtikelMengen.Transform(menge, mengenItem.Umrechnung, true, MengeBasisNks, Convert.ToInt16(roundUp ? 1 : 0));
        }

        public MengenartItem GetMengenItem(FromSage.ArtikelMengenart mengeart)
        {
            switch (mengeart)
            {
                case FromSage.ArtikelMengenart.Basismenge:
                    return new MengenartItem() { Me = this.MengeBasisMe, Umrechnung = 1, Nks = this.MengeBasisNks };
                case FromSage.ArtikelMengenart.Lagermenge:
                    return new MengenartItem() { Me = this.MengeLagerMe, Umrechnung = this.MengeLagerUmrechnung, Nks = this.MengeLagerNks };
                case FromSage.ArtikelMengenart.VkMenge:
                    return new MengenartItem() { Me = this.MengeVkMe, Umrechnung = this.MengeVkUmrechnung, Nks = this.MengeVkNks };
                case FromSage.ArtikelMengenart.VpMenge:
                    // The packaging factor is chained through the sales unit, and sales decimals
                    // are used. For example, a sales factor of 6 and a packaging factor of 4 give
                    // 24.
                    return new MengenartItem() { Me = this.MengeVpMe, Umrechnung = this.MengeVkUmrechnung * this.MengeVpUmrechnung, Nks = this.MengeVkNks };
                case FromSage.ArtikelMengenart.AK_mengeneinheit:
                    return new MengenartItem() { Me = this.MengeEkMe, Umrechnung = this.MengeEkUmrechnung, Nks = this.MengeEkNks };
                default:
                    // Any other value, including the -1 carton marker, throws.
                    throw new ArgumentOutOfRangeException(nameof(mengeart));
            }
        }

        public int GetCollAnzahl(decimal menge, FromSage.ArtikelMengenart mengenart)
        {
            // Returns 1 without looking at the amount when the quantity is already in the carton
            // kind or no carton kind is set.
            if (mengenart == ColliMengeArt || (int)ColliMengeArt == -1) return 1;

            // Converts to base with commercial rounding first; only the step into the carton kind
            // rounds up.
            var basisMenge = GetMengeBasis(menge, mengenart);
            // Rounded up to the carton-unit decimals first, then to a whole carton: with 24 base
            // units per carton, 50 base units give 2.09 and therefore 3 cartons.
            return (int)Math.Ceiling(GetMenge(basisMenge, ColliMengeArt, true));
        }
    }
}
