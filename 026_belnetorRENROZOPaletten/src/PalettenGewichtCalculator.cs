/*
 * Computes the net and gross weight of a base quantity from weights given per Basis, Lager,
 * Verkauf or Verpackung unit. GetGewicht converts the base quantity into the chosen unit with the
 * stored factors and multiplies it by that unit's weights. The result is returned as a
 * GewichtItem.
 */
using belnetor.Shared.Data;
using belnetor.Shared.FromSage;

namespace belnetor.RENROZO.Paletten
{
    public class GewichtItem
    {
        public decimal Netto { get; set; }
        public decimal Brutto { get; set; }
    }

    public class PalettenGewichtCalculator
    {
        public decimal UmrechnungLager { get; }
        public decimal UmrechnungVK { get; }
        public decimal UmrechnungVP { get; }
        public decimal? BasisNetto { get; }
        public decimal? BasisBrutto { get; }
        public decimal? LagerNetto { get; }
        public decimal? LagerBrutto { get; }
        public decimal? VKNetto { get; }
        public decimal? VKBrutto { get; }
        public decimal? VPNetto { get; }
        public decimal? VPBrutto { get; }

        /// <summary>
        /// Reads the eight per-unit weights from the variant's user-defined fields.
        /// </summary>
        public PalettenGewichtCalculator(decimal? umrechnungLager, decimal? umrechnungVK, decimal? umrechnungVP, ArtikelVariantItem artikelVar)
            : this(umrechnungLager,
                  umrechnungVK,
                  umrechnungVP,
                  artikelVar.UserDefinedFields["USER_GewichtBasisNetto"].GetValue<decimal>(),
                  artikelVar.UserDefinedFields["USER_GewichtBasisBrutto"].GetValue<decimal>(),
                  artikelVar.UserDefinedFields["USER_GewichtLMENetto"].GetValue<decimal>(),
                  artikelVar.UserDefinedFields["USER_GewichtLMEBrutto"].GetValue<decimal>(),
                  artikelVar.UserDefinedFields["USER_GewichtVKNetto"].GetValue<decimal>(),
                  artikelVar.UserDefinedFields["USER_GewichtVKBrutto"].GetValue<decimal>(),
                  artikelVar.UserDefinedFields["USER_GewichtVPNetto"].GetValue<decimal>(),
                  artikelVar.UserDefinedFields["USER_GewichtVPBrutto"].GetValue<decimal>())
        {
        }

        public PalettenGewichtCalculator(decimal? umrechnungLager, decimal? umrechnungVK, decimal? umrechnungVP, decimal? basisNetto, decimal? basisBrutto, decimal? lagerNetto, decimal? lagerBrutto, decimal? vkNetto, decimal? vkBrutto, decimal? vpNetto, decimal? vpBrutto)
        {
            // A missing or zero factor becomes 1, so that unit counts as one base unit and the
            // divisions below do not divide by zero.
            UmrechnungLager = umrechnungLager.GetValueOrDefault() == 0 ? 1 : umrechnungLager.GetValueOrDefault();
            UmrechnungVK = umrechnungVK.GetValueOrDefault() == 0 ? 1 : umrechnungVK.GetValueOrDefault();
            UmrechnungVP = umrechnungVP.GetValueOrDefault() == 0 ? 1 : umrechnungVP.GetValueOrDefault();
            BasisNetto = basisNetto;
            BasisBrutto = basisBrutto;
            LagerNetto = lagerNetto;
            LagerBrutto = lagerBrutto;
            VKNetto = vkNetto;
            VKBrutto = vkBrutto;
            VPNetto = vpNetto;
            VPBrutto = vpBrutto;
        }

        public GewichtItem GetGewicht(ArtikelMengenart mengenArt, decimal mengeBasis)
        {
            switch (mengenArt)
            {
                // A missing weight counts as 0, which gives 0 for that value.
                case ArtikelMengenart.Basis:
                    return new GewichtItem()
                    {
                        Netto = mengeBasis * BasisNetto.GetValueOrDefault(),
                        Brutto = mengeBasis * BasisBrutto.GetValueOrDefault()
                    };

                // 120 base with VK factor 12 and 2.5 net per VK unit gives 10 * 2.5 = 25 net.
                case ArtikelMengenart.Verkauf:
                    return new GewichtItem()
                    {
                        Netto = (mengeBasis / UmrechnungVK) * VKNetto.GetValueOrDefault(),
                        Brutto = (mengeBasis / UmrechnungVK) * VKBrutto.GetValueOrDefault()
                    };

                // The VP factor counts VK units, so base is divided by VP*VK: 240 base with VK 12
                // and VP 4 gives 5 packages.
                case ArtikelMengenart.Verpackung:
                    return new GewichtItem()
                    {
                        Netto = (mengeBasis / (UmrechnungVP * UmrechnungVK)) * VPNetto.GetValueOrDefault(),
                        Brutto = (mengeBasis / (UmrechnungVP * UmrechnungVK)) * VPBrutto.GetValueOrDefault()
                    };
                case ArtikelMengenart.Lager:
                    return new GewichtItem()
                    {
                        Netto = (mengeBasis / UmrechnungLager) * LagerNetto.GetValueOrDefault(),
                        Brutto = (mengeBasis / UmrechnungLager) * LagerBrutto.GetValueOrDefault()
                    };
                // Any other kind returns 0 net and 0 gross.
                default:
                    return new GewichtItem();
            }
        }
    }
}
