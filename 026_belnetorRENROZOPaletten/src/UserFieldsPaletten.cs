/*
 * Holds the names of USER_ fields that pallet code reads: article label report, printer and count
 * settings in three sets plus a parent-pallet set, EAN codes, conversion factors, quantity kinds,
 * layer layout, per-variant net and gross weights, and a pallet's shipped flag. They are const
 * strings, so callers in other assemblies keep the old text until they are rebuilt. Changing a
 * value here therefore changes the field that each caller uses only after recompiling.
 */
namespace belnetor.RENROZO.Paletten
{
    public static class UserFieldsPaletten
    {
        /// <summary>
        /// Name, printer and count form a triple. The 2 and Vk sets repeat it, with the suffix
        /// added to each field name.
        /// </summary>
        public const string ArtikelPalettenetikettName = "USER_PalettenetikettName";
        public const string ArtikelPalettenetikettDrucker = "USER_PalettenetikettDrucker";
        public const string ArtikelPalettenetikettAnzahl = "USER_PalettenetikettAnzahl";

        public const string ArtikelPalettenetikettName2 = "USER_PalettenetikettName2";
        public const string ArtikelPalettenetikettDrucker2 = "USER_PalettenetikettDrucker2";
        public const string ArtikelPalettenetikettAnzahl2 = "USER_PalettenetikettAnzahl2";
        
        public const string ArtikelPalettenetikettNameVk = "USER_PalettenetikettNameVk";
        public const string ArtikelPalettenetikettDruckerVk = "USER_PalettenetikettDruckerVk";
        public const string ArtikelPalettenetikettAnzahlVk = "USER_PalettenetikettAnzahlVk";

        /// <summary>
        /// The report name is stored under a field ending in Bericht, not Name. The load-carrier
        /// key field has no Kz suffix.
        /// </summary>
        public const string ArtikelVaterPalettenEtikettName = "USER_VaterpalettenEtikettBericht";
        public const string ArtikelVaterPalettenEtikettDrucker = "USER_VaterpalettenEtikettDrucker";
        public const string ArtikelVaterPalettenEtikettAnzahl = "USER_VaterpalettenEtikettAnzahl";
        public const string ArtikelVaterPalettenEtikettLadungstraegerKz = "USER_VaterpalettenEtikettLadungstraeger";

        /// <summary>
        /// Holds EAN fields for the packaging levels named Palette, UnterVP and Handelseinheit.
        /// </summary>
        public const string ArtikelEANPalette = "USER_EANPalette";
        public const string ArtikelEANUnterVP = "USER_EANUnterVP";
        public const string ArtikelEANHandelseinheit = "USER_EANHandelseinheit";

        public const string ArtikelNVENummernkreis = "USER_NVENummernkreis";

        public const string ArtikelVPVKUmrechnung = "USER_VPVKUmrechnung";

        public const string ArtikelUmrechnungPaletteVerbraucherVP = "USER_UmrechnungPaletteVerbraucherVP";

        public const string ArtikelCUinVKME = "USER_CUinVKME";

        public const string ArtikelUmrechnungHandelseinheit = "USER_UmrechnungHandelseinheit";
        public const string ArtikelUmrechnungVerbrauchereinheit = "USER_UmrechnungVerbrauchereinheit";

        public const string ArtikelVerbrauchereinheitME = "USER_VerbraucherEinheitME";

        public const string ArtikelMengeartHandelseinheit = "USER_MengeartHandelseinheit";
        public const string ArtikelMengeartVerbrauchereinheit = "USER_MengeartVerbrauchereinheit";

        /// <summary>
        /// Uses the same field text as ArtikelVPVKUmrechnung, so both constants read and write one
        /// field.
        /// </summary>
        public const string ArtikelMengeProPalette = "USER_VPVKUmrechnung";

        public const string ArtikelPaletteMengeIstAenderbar = "USER_PaletteMengeIstAenderbar";

        /// <summary>
        /// Describes an article's layer layout: pieces per layer, number of layers and layer
        /// height.
        /// </summary>
        public const string ArtikelStckLage = "USER_StckLage";
        public const string ArtikelLagen = "USER_Lagen";
        public const string ArtikelLageHoehe = "USER_LageHoehe";
        
        /// <summary>
        /// Net and gross weight pairs for the unit levels Basis, LME, VK and VP, although the field
        /// texts carry no variant marker.
        /// </summary>
        public const string ArtVariantGewichtBasisNetto = "USER_GewichtBasisNetto";
        public const string ArtVariantGewichtBasisBrutto = "USER_GewichtBasisBrutto";
        public const string ArtVariantGewichtLMENetto = "USER_GewichtLMENetto";
        public const string ArtVariantGewichtLMEBrutto = "USER_GewichtLMEBrutto";
        public const string ArtVariantGewichtVKNetto = "USER_GewichtVKNetto";
        public const string ArtVariantGewichtVKBrutto = "USER_GewichtVKBrutto";
        public const string ArtVariantGewichtVPNetto = "USER_GewichtVPNetto";
        public const string ArtVariantGewichtVPBrutto = "USER_GewichtVPBrutto";

        /// <summary>
        /// The only constant prefixed Palette rather than Artikel or ArtVariant.
        /// </summary>
        public const string PaletteIstVersendet = "USER_IstVersendet";
    }
}
