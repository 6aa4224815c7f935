/*
 * Holds the settings of an article variant for pallet labels, EAN codes, units, conversions, layer
 * packing and weights as a plain property bag with no logic. Most numeric fields are nullable, so
 * an unset value stays null rather than 0.
 */
using belnetor.Shared.FromSage;

namespace belnetor.RENROZO.Paletten
{
    /// <summary>
    /// Pallet label, unit, packing and weight settings of an article variant (Extensions.ToPalettenConfig).
    /// </summary>
    public class PalettenEtikettenConfig
    {
        public string Artikelnummer { get; set; }
        public int AuspraegungId { get; set; }
        public string Bezeichnung1 { get; set; }
        public string Bezeichnung2 { get; set; }
        public string Matchcode { get; set; }
        /// <summary>
        /// Both are nullable shorts rather than flags, so they can hold more than two states or no
        /// value at all.
        /// </summary>
        public short? Chargenpflicht { get; set; }
        public short? Nachweispflicht { get; set; }
        public bool Lagerfuehrung { get; set; }
        /// <summary>
        /// Three label sets follow, each with a name, a printer and a nullable count: this one, the
        /// set ending in 2, and the set ending in Vk.
        /// </summary>
        public string PalettenetikettName { get; set; }
        public string PalettenetikettDrucker { get; set; }
        public int? PalettenetikettAnzahl { get; set; }
        public string PalettenetikettName2 { get; set; }
        public string PalettenetikettDrucker2 { get; set; }
        public int? PalettenetikettAnzahl2 { get; set; }
        public string PalettenetikettNameVk { get; set; }
        public string PalettenetikettDruckerVk { get; set; }
        public int? PalettenetikettAnzahlVk { get; set; }
        /// <summary>
        /// The label set with the ArtikelVater prefix has one field more than the others,
        /// LadungstraegerKz.
        /// </summary>
        public string ArtikelVaterPalettenEtikettName { get; set; }
        public string ArtikelVaterPalettenEtikettDrucker { get; set; }
        public int? ArtikelVaterPalettenEtikettAnzahl { get; set; }
        public string ArtikelVaterPalettenEtikettLadungstraegerKz { get; set; }
        public string EANPalette { get; set; }
        public string EANUnterVP { get; set; }
        public string EANHandelseinheit { get; set; }
        public string NVENummernkreis { get; set; }
        public decimal? MengeVKUmrechnung { get; set; }
        public decimal? MengeVPUmrechnung { get; set; }
        public decimal? MengeLagerUmrechnung { get; set; }
        /// <summary>
        /// The NKS values are nullable shorts and pair with the unit strings below for Basis, VK,
        /// VP and Lager.
        /// </summary>
        public short? MengeBasisNKS { get; set; }
        public short? MengeVKNKS { get; set; }
        public short? MengeVPNKS { get; set; }
        public short? MengeLagerNKS { get; set; }
        public string MengeBasisEinheit { get; set; }
        public string MengeVKEinheit { get; set; }
        public string MengeVPEinheit { get; set; }
        public string MengeLagerEinheit { get; set; }
        public decimal? VPVKUmrechnung { get; set; }
        public decimal? UmrechnungPaletteVerbraucherVP { get; set; }
        public decimal? CUinVKME { get; set; }
        public decimal? UmrechnungHandelseinheit { get; set; }
        /// <summary>
        /// This is the only conversion stored as double; combining it with the decimal fields needs
        /// an explicit cast.
        /// </summary>
        public double? UmrechnungVerbrauchereinheit { get; set; }
        /// <summary>
        /// This quantity kind is the ArtikelMengenart enum, while its consumer-unit counterpart is
        /// a plain short.
        /// </summary>
        public ArtikelMengenart? MengeartHandelseinheit { get; set; }
        public short? MengeartVerbrauchereinheit { get; set; }
        public string VerbraucherEinheitME { get; set; }
        public bool? PaletteMengeIstAenderbar { get; set; }
        /// <summary>
        /// StckLage and Lagen are nullable shorts and LageHoehe a nullable decimal, so any of them
        /// can be missing independently.
        /// </summary>
        public short? StckLage { get; set; }
        public short? Lagen { get; set; }
        public decimal? LageHoehe { get; set; }
        /// <summary>
        /// Net and gross weights come in nullable decimal pairs for Basis, LME, VK and VP.
        /// </summary>
        public decimal? GewichtBasisNetto { get; set; }
        public decimal? GewichtBasisBrutto { get; set; }
        public decimal? GewichtLMENetto { get; set; }
        public decimal? GewichtLMEBrutto { get; set; }
        public decimal? GewichtVKNetto { get; set; }
        public decimal? GewichtVKBrutto { get; set; }
        public decimal? GewichtVPNetto { get; set; }
        public decimal? GewichtVPBrutto { get; set; }
    }
}
