/*
 * Holds, for one article, the unit name, conversion factor and decimal places of its base, stock,
 * sales and packaging quantities, and converts amounts through ArtikelMengen.Transform. Every
 * constructor ends in the one taking all eleven values, which turns null or zero factors into 1
 * and null decimal places into 0. GetMengenItem picks unit, factor and places for a requested
 * ArtikelMengenart and falls back to a simpler unit when one is blank; the instance GetMenge and
 * GetMengeBasis feed that choice to Transform, while the static overloads take factor and places
 * from the caller.
 */
using System;
using belnetor.Data;

namespace belnetor.MdeNext.Data
{
    public class MengenCalculator
    {
        #region Properties

        public short MengeBasisNks { get; set; }

        public string MengeBasisMe { get; set; }

        /// <summary>
        /// Set to 1 by the constructor when given null or 0; the public setter can still store 0
        /// afterwards.
        /// </summary>
        public decimal MengeLagerUmrechnung { get; set; }

        public short MengeLagerNks { get; set; }

        public string MengeLagerMe { get; set; }

        public decimal MengeVkUmrechnung { get; set; }

        public short MengeVkNks { get; set; }


        public string MengeVkMe { get; set; }

        public decimal MengeVpUmrechnung { get; set; }

        public short MengeVpNks { get; set; }

        public string MengeVpMe { get; set; }

        #endregion

        #region Static Methods

        /// <summary>
        /// Calls Transform with false as third argument, where GetMengeBasis passes true;
        /// rundungsart defaults to 0 and is passed on unchanged.
        /// </summary>
        public static decimal GetMenge(decimal mengeBasis, decimal umrechnungsFaktor, short nks, short rundungsart = 0)
        {
            return belnetor.Data.ArtikelMengen.Transform(mengeBasis, umrechnungsFaktor, false, nks, rundungsart);
        }

        /// <summary>
        /// Unlike the constructor, neither static overload replaces a zero umrechnungsFaktor.
        /// </summary>
        public static decimal GetMengeBasis(decimal mengeBasis, decimal umrechnungsFaktor, short nks, short rundungsart = 0)
        {
            return belnetor.Data.ArtikelMengen.Transform(mengeBasis, umrechnungsFaktor, true, nks, rundungsart);
        }

        #endregion

        #region Constructors

        /// <summary>
        /// Takes units, factors and decimal places from the position and delegates to the full
        /// constructor.
        /// </summary>
        public MengenCalculator(PalettenPosItem palPos) : this(palPos.MengeBasisEinheit, palPos.MengeBasisNKS, palPos.MengeLagerEinheit, palPos.MengeLagerUmrechnung,
            palPos.MengeLagerNKS, palPos.MengeVKEinheit, palPos.MengeVKUmrechnung, palPos.MengeVKNKS, palPos.MengeVPEinheit, palPos.MengeVPUmrechnung, palPos.MengeVKNKS)
        {
        }

        /// <summary>
        /// A null artikel throws NullReferenceException while its properties are read for the
        /// delegated call.
        /// </summary>
        public MengenCalculator(ArtikelItem artikel) : this(
            artikel.Basismengeneinheit, artikel.DezimalstellenBasis, artikel.Lagermengeneinheit, artikel.UmrechnungsFaktorLME, artikel.DezimalstellenLager,
            artikel.Verkaufsmengeneinheit, artikel.UmrechnungsfaktorVK, artikel.DezimalstellenVK, artikel.VerpackungseinheitVK, artikel.UmrechnungsfaktorVPVK, artikel.DezimalstellenVK)
        {
        }

        /// <summary>
        /// Reads units, factors and decimal places from the article of a document position.
        /// </summary>
        public MengenCalculator(MdeBelegPosition pos) : this(pos.ArtikelItem)
        {
        }

        /// <summary>
        /// Unit names are stored as given, even null or blank; GetMengenItem treats a blank name as
        /// a missing unit.
        /// </summary>
        public MengenCalculator(string basisMe, short? nksBasis,
            string lagerMe, decimal? umrechnungLager, short? nksLager,
            string vkMe, decimal? umrechnungVk, short? nksVk,
            string vpMe, decimal? umrechnungVp, short? nksVP)
        {
            this.MengeBasisMe = basisMe;
            this.MengeLagerMe = lagerMe;
            this.MengeVkMe = vkMe;
            this.MengeVpMe = vpMe;
            
            this.MengeBasisNks = nksBasis ?? 0;

            // A null or zero factor becomes 1; for example null or 0 gives 1, while 2.5 stays 2.5.
            // The stock, sales and packaging factors follow this rule.
            this.MengeLagerUmrechnung = (umrechnungLager ?? 0) == 0 ? 1 : umrechnungLager ?? 0;
            this.MengeLagerNks = nksLager ?? 0;
            
            this.MengeVkUmrechnung = (umrechnungVk ?? 0) == 0 ? 1 : umrechnungVk ?? 0;
            this.MengeVkNks = nksVk ?? 0;

            this.MengeVpUmrechnung = (umrechnungVp ?? 0) == 0 ? 1 : umrechnungVp ?? 0;
            this.MengeVpNks = nksVP ?? 0;
        }

        #endregion

        #region Public Methods

        /// <summary>
        /// This method gets the given amount in the specific mengeart.
        /// </summary>
        public decimal GetMenge(decimal mengeBasis, ArtikelMengenart mengeart, bool roundUp = false)
        {
            // Uses the unit GetMengenItem falls back to, so asking for Lagermenge with no stock
            // unit converts with factor 1 and the base decimal places.
            MengenartItem mengenart = this.GetMengenItem(mengeart);
            // roundUp true becomes rundungsart 1 and false becomes 0; the decimal places are those
            // of the chosen unit.
            return belnetor.Data.ArtikelMengen.Transform(mengeBasis, mengenart.Umrechnung, false, mengenart.Nks, roundUp ? Convert.ToInt16(1) : Convert.ToInt16(0));
        }

        /// <summary>
        /// This method gets the base amount of the given amount in the specific mengeart.
        /// </summary>
        public decimal GetMengeBasis(decimal menge, ArtikelMengenart mengeart, bool roundUp = false)
        {
            MengenartItem mengenart = this.GetMengenItem(mengeart);
            // Passes MengeBasisNks, not the chosen unit's Nks, while the factor still comes from
            // the chosen or fallback unit.
            return belnetor.Data.ArtikelMengen.Transform(menge, mengenart.Umrechnung, true, this.MengeBasisNks, roundUp ? Convert.ToInt16(1) : Convert.ToInt16(0));
        }

        /// <summary>
        /// This method returns the MengenartItem for the given Mengeart.
        /// </summary>
        public MengenartItem GetMengenItem(ArtikelMengenart mengeart)
        {
            // Each call builds a new MengenartItem, so changing the result leaves the calculator
            // unchanged. When a fallback is taken the returned Mengeart differs from the requested
            // one, which lets callers see which unit was actually used.
            switch (mengeart)
            {
                case ArtikelMengenart.Basismenge:
                    return new MengenartItem()
                    {
                        Mengeart = mengeart,
                        Umrechnung = 1,
                        Nks = this.MengeBasisNks,
                        Me = this.MengeBasisMe
                    };

                case ArtikelMengenart.Lagermenge:
                    // A null, empty or whitespace-only stock unit name counts as missing and
                    // yields the base unit item.
                    if (!string.IsNullOrWhiteSpace(this.MengeLagerMe))
                    {
                        return new MengenartItem()
                        {
                            Mengeart = mengeart,
                            Umrechnung = this.MengeLagerUmrechnung,
                            Nks = this.MengeLagerNks,
                            Me = this.MengeLagerMe
                        };
                    }
                    else
                    {
                        return new MengenartItem()
                        {
                            Mengeart = ArtikelMengenart.Basismenge,
                            Umrechnung = 1,
                            Nks = this.MengeBasisNks,
                            Me = this.MengeBasisMe
                        };
                    }

                case ArtikelMengenart.Verkaufsmenge:
                    if (!string.IsNullOrWhiteSpace(this.MengeVkMe))
                    {
                        return new MengenartItem()
                        {
                            Mengeart = mengeart,
                            Umrechnung = this.MengeVkUmrechnung,
                            Nks = this.MengeVkNks,
                            Me = this.MengeVkMe
                        };
                    }
                    else
                    {
                        return new MengenartItem()
                        {
                            Mengeart = ArtikelMengenart.Basismenge,
                            Umrechnung = 1,
                            Nks = this.MengeBasisNks,
                            Me = this.MengeBasisMe
                        };
                    }

                // Falls back in two steps: packaging unit first, then sales unit, then base unit.
                case ArtikelMengenart.Verpackungseinheit:
                    if (!string.IsNullOrWhiteSpace(this.MengeVpMe))
                    {
                        // The factor is sales factor times packaging factor, with the sales
                        // decimal places; for example MengeVkUmrechnung 12 and MengeVpUmrechnung
                        // 10 give Umrechnung 120.
                        return new MengenartItem()
                        {
                            Mengeart = mengeart,
                            Umrechnung = this.MengeVkUmrechnung * this.MengeVpUmrechnung,
                            Nks = this.MengeVkNks,
                            Me = this.MengeVpMe
                        };
                    }
                    else if (!string.IsNullOrWhiteSpace(this.MengeVkMe))
                    {
                        // With no packaging unit but a sales unit, the item is the Verkaufsmenge
                        // one with only the sales factor.
                        return new MengenartItem()
                        {
                            Mengeart = ArtikelMengenart.Verkaufsmenge,
                            Umrechnung = this.MengeVkUmrechnung,
                            Nks = this.MengeVkNks,
                            Me = this.MengeVkMe
                        };
                    }
                    else
                    {
                        return new MengenartItem()
                        {
                            Mengeart = ArtikelMengenart.Basismenge,
                            Umrechnung = 1,
                            Nks = this.MengeBasisNks,
                            Me = this.MengeBasisMe
                        };
                    }

                // Any ArtikelMengenart value not handled above throws ArgumentOutOfRangeException.
                default:
                    throw new ArgumentOutOfRangeException("Mengeart nicht korrekt nicht definiert.");
            }
        }

        #endregion
    }
}
