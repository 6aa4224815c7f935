/*
 * Extends MengenCalculator with a trading unit (Handelseinheit) and an optional consumer unit
 * (Verbrauchereinheit). The trading unit decides which base conversion factor and which decimal
 * places apply. The consumer unit is either an ArtikelMengenart value or, marked by -1, a free
 * factor per trading unit with its own decimals. Consumer conversions in the factor mode go
 * through the trading unit. Pallet counts divide a base quantity by the base quantity of one
 * pallet.
 */
using System;
using Renlarex.Core.Tools;
using belnetor.Shared.FromSage;
using belnetor.Shared.Data;

namespace belnetor.RENROZO.Paletten
{
    public class PalMengenCalculator : MengenCalculator
    {
        /// <summary>
        /// Consumer decimals for the factor mode; set only by the factor overload of
        /// SetMengenSchemaVerbraucher.
        /// </summary>
        private short _nksVerbraucher;
        /// <summary>
        /// Consumer units per trading unit; used only when _mengeArtVerbraucher is -1.
        /// </summary>
        private decimal? _umrechnungsFactorVerbraucherJeHandel;
        /// <summary>
        /// Null means no consumer unit, -1 means factor mode, and any other value is an
        /// ArtikelMengenart cast to short.
        /// </summary>
        private short? _mengeArtVerbraucher;
        /// <summary>
        /// Filled only by the article constructor from USER_VPVKUmrechnung, with 0 when missing.
        /// The other constructors leave it 0.
        /// </summary>
        private readonly decimal _mengeVKVP;

        public ArtikelMengenart MengeartHandelseinheit { get; private set; }

        public bool MengeVerbraucherDefined
        {
            get
            {
                return _mengeArtVerbraucher != null;
            }
        }

        /// <summary>
        /// Base units per trading unit. Verpackung multiplies the VK and VP factors, so VK 10 and
        /// VP 6 give 60. Unknown kinds fall back to 1, as Basis does.
        /// </summary>
        public decimal MengeHandelUmrechnung
        {
            get
            {
                switch (this.MengeartHandelseinheit)
                {
                    case ArtikelMengenart.Basis:
                        return 1;

                    case ArtikelMengenart.Lager:
                        return base.MengeLagerUmrechnung;

                    case ArtikelMengenart.Verkauf:
                        return base.MengeVkUmrechnung;

                    case ArtikelMengenart.Verpackung:
                        return base.MengeVkUmrechnung * base.MengeVpUmrechnung;

                    default:
                        return 1;
                }
            }
        }

        /// <summary>
        /// Decimals that match the trading unit; unknown kinds use the base decimals.
        /// </summary>
        public short MengeHandelNks
        {
            get
            {
                switch (this.MengeartHandelseinheit)
                {
                    case ArtikelMengenart.Basis:
                        return this.MengeBasisNks;

                    case ArtikelMengenart.Lager:
                        return this.MengeLagerNks;

                    case ArtikelMengenart.Verkauf:
                        return this.MengeVkNks;

                    case ArtikelMengenart.Verpackung:
                        return this.MengeVpNks;

                    default:
                        return this.MengeBasisNks;
                }
            }
        }

        /// <summary>
        /// Treats _mengeVKVP as a count of trading units and converts it to base units.
        /// </summary>
        public decimal MengeBasisProPalette
        {
            get
            {
                return this.GetMengeBasis4Handel(this._mengeVKVP);
            }
        }

        /// <summary>
        /// Reads units and factors from the article, and the trading and consumer settings from its
        /// user-defined fields; consumer decimals are fixed at 4.
        /// </summary>
        public PalMengenCalculator(ArtikelItem artikel)
            : this(artikel.Basismengeneinheit, artikel.DezimalstellenBasis, artikel.Lagermengeneinheit, artikel.UmrechnungsFaktorLME, artikel.DezimalstellenLager, artikel.Verkaufsmengeneinheit, artikel.UmrechnungsfaktorVK, artikel.DezimalstellenVK, artikel.VerpackungseinheitVK, artikel.UmrechnungsfaktorVPVK, artikel.DezimalstellenVK, artikel.UserDefinedFields["USER_MengeartHandelseinheit"].GetValue<ArtikelMengenart>(), artikel.UserDefinedFields["USER_VerbraucherEinheitME"].GetString(), artikel.UserDefinedFields["USER_MengeartVerbrauchereinheit"].GetValue<short>(), new decimal?(ConversionHelper.ToDecimal(artikel.UserDefinedFields["USER_UmrechnungVerbrauchereinheit"].Value)), (short)4)
        {
            this._mengeVKVP = artikel.UserDefinedFields["USER_VPVKUmrechnung"].GetValue<decimal>().GetValueOrDefault();
        }

        /// <summary>
        /// Rebuilds the unit setup stored on a palette position; _mengeVKVP stays 0 here.
        /// </summary>
        public PalMengenCalculator(PalettePosItem pos) : this(pos.MengeBasisEinheit, pos.MengeBasisNKS, pos.MengeLagerEinheit, pos.MengeLagerUmrechnung, pos.MengeLagerNKS, pos.MengeVKEinheit, pos.MengeVKUmrechnung, pos.MengeVKNKS, pos.MengeVPEinheit, pos.MengeVPUmrechnung, pos.MengeVPNKS, pos.MengeartHandelseinheit, pos.MEVerbrauchereinheit, pos.MengeartVerbrauchereinheit, pos.MengeVerbrauchereinheitenJeHandelseinheit, (short)4)
        {            
        }

        public PalMengenCalculator(string basisMe, short? nksBasis, string lagerMe, decimal? umrechnungLager, short? nksLager, string vkMe, decimal? umrechnungVK, short? nksVK, string vpMe, decimal? umrechnungVP, short? nksVP, ArtikelMengenart? mengeartHandelseinheit = null, string verbraucherMe = null, short? mengeartVerbrauchereinheit = null, decimal? mengeUmrechnungVerbraucher2Handel = null, short mengeVerbraucherNks = 4)
            : base(basisMe, nksBasis, lagerMe, umrechnungLager, nksLager, vkMe, umrechnungVK, nksVK, vpMe, umrechnungVP, nksVP, (ArtikelMengenart)(-1))
        {
            this.SetMengenSchemaHandel(mengeartHandelseinheit);
            // Null or -1 selects factor mode, which only takes effect when
            // mengeUmrechnungVerbraucher2Handel is not null. Any other value goes to the unit
            // overload.
            if (mengeartVerbrauchereinheit == null || mengeartVerbrauchereinheit == (short)-1)
            {
                this.SetMengenSchemaVerbraucher(mengeUmrechnungVerbraucher2Handel, mengeVerbraucherNks);
            }
            else
            {
                SetMengenSchemaVerbraucher(mengeartVerbrauchereinheit);
            }
        }

        public decimal? GetUmrechnungsFactorVerbraucherJeHandel
        {
            get { return _umrechnungsFactorVerbraucherJeHandel; }
        }

        public void SetUmrechnungsFactorVerbraucherJeHandel(decimal value)
        {
        }

        public void SetMengenSchemaHandel(ArtikelMengenart? mengeartHandelseinheit)
        {
            // Null falls back to Basis, so a trading unit is always set.
            this.MengeartHandelseinheit = mengeartHandelseinheit != null ? mengeartHandelseinheit.Value : ArtikelMengenart.Basis;
        }

        public void SetMengenSchemaVerbraucher(decimal? umrechnung2Handel, short nks = 4)
        {
            // A null factor leaves the consumer unit undefined, and the Verbraucher getters then
            // return null.
            if (umrechnung2Handel == null) return;

            this._mengeArtVerbraucher = -1;
            this._umrechnungsFactorVerbraucherJeHandel = umrechnung2Handel;
            this._nksVerbraucher = nks;
        }

        public void SetMengenSchemaVerbraucher(short? mengeart)
        {
            if (mengeart == null) return;

            // -1 is reserved for the factor mode set by the other overload.
            if (mengeart.Value == -1) throw new InvalidOperationException("Use SetMengenSchemaVerbraucher to provide umrechnung2Handel");

            ArtikelMengenart artikelMengenart;
            if (!Enum.TryParse(mengeart.Value.ToString(), true, out artikelMengenart)) throw new ArgumentOutOfRangeException("mengeart");
            this._mengeArtVerbraucher = mengeart.Value;
        }

        public decimal? GetMengeVerbraucher(decimal mengeBasis)
        {
            const int umrechnung2Handel = 1;//Sonderfall bei dem, die Menge aus der Basis = Verbrauchereinheit ist und damit folgende Umrechnung 1 ist

            if (!MengeVerbraucherDefined) return null;
            // Unit mode converts base straight to that unit through the base calculator.
            if (_mengeArtVerbraucher != -1) return GetMenge(mengeBasis, (ArtikelMengenart)_mengeArtVerbraucher.Value, false);
            decimal mengeHandel = GetMengeHandel(mengeBasis);
            if (_mengeArtVerbraucher == (short)MengeartHandelseinheit && _umrechnungsFactorVerbraucherJeHandel == 0) _umrechnungsFactorVerbraucherJeHandel = umrechnung2Handel;
            // Factor mode: base to trading unit, then Transform with true and _nksVerbraucher
            // decimals. GetMengeBasis4Verbraucher calls Transform with false for the reverse
            // direction. The factor is not null here, because the factor setter returns early on
            // null.
            return mengeHandel.Transform(_umrechnungsFactorVerbraucherJeHandel.Value, true, _nksVerbraucher);
        }

        public decimal? GetMengeBasis4Verbraucher(decimal mengeVerbraucher)
        {
            const int umrechnung2Handel = 1;//Sonderfall bei dem, die Menge aus der Basis = Verbrauchereinheit ist und damit folgende Umrechnung 1 ist

            if (!MengeVerbraucherDefined) return null;
            if (_mengeArtVerbraucher != -1) return base.GetMengeBasis(mengeVerbraucher, (ArtikelMengenart)_mengeArtVerbraucher.Value, false);

            if (_mengeArtVerbraucher == (short)MengeartHandelseinheit && _umrechnungsFactorVerbraucherJeHandel == 0) _umrechnungsFactorVerbraucherJeHandel = umrechnung2Handel;
            // Reverse path: consumer to trading unit, rounded to the trading unit's decimals, then
            // trading unit to base.
            decimal mengeHandel = mengeVerbraucher.Transform(_umrechnungsFactorVerbraucherJeHandel.Value, false, MengeHandelNks);
            return GetMengeBasis4Handel(mengeHandel);
        }

        public decimal GetMengeHandel(decimal mengeBasis)
        {
            return GetMenge(mengeBasis, MengeartHandelseinheit);
        }

        public decimal GetMengeBasis4Handel(decimal mengeHandel)
        {
            return GetMengeBasis(mengeHandel, MengeartHandelseinheit);
        }

        public int GetAnzahlPalettenRounded(decimal mengeBasis)
        {
            decimal anzahlPaletten = GetAnzahlPaletten(mengeBasis);
            // Rounds up to whole pallets: 250 base with 100 per pallet gives 2.5, then 3.
            return (int)Math.Ceiling(anzahlPaletten);
        }

        public decimal GetAnzahlPaletten(decimal mengeBasis)
        {
            // Returns 0 instead of dividing by zero when no per-pallet quantity is known.
            if (this.MengeBasisProPalette == 0) return 0;

            return (decimal)mengeBasis/this.MengeBasisProPalette;
        }
    }
}
