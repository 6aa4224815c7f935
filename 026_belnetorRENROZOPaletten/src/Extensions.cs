/*
 * Turns an ERP article and one of its variants into the settings object that pallet label printing
 * and quantity conversion work from. The single extension method builds a PalettenEtikettenConfig
 * in one pass. It copies plain article properties, reads a long list of article user-defined
 * fields by fixed key, and fills the weight fields from the variant's user-defined fields. The VK
 * label settings fall back to the primary label settings when their own fields are empty. The
 * method has no side effects, so each call returns a new, independent object.
 */
using System.Text;
using belnetor.RENROZO.Chargen;
using belnetor.Shared;
using belnetor.Shared.Data;
using belnetor.Shared.FromSage;

namespace belnetor.RENROZO.Paletten
{
    public static class Extensions
    {
        /// <summary>
        /// Apart from the weights and AuspraegungID, every value comes from artikel. Each
        /// user-defined field is fetched through the indexer with a literal key, so renaming a
        /// field in the data model means changing the matching string here.
        /// </summary>
        public static PalettenEtikettenConfig ToPalettenConfig(this ArtikelItem artikel, ArtikelVariantItem variant)
        {
            var config = new PalettenEtikettenConfig()
            {
                Artikelnummer = artikel.Artikelnummer,
                AuspraegungId = variant.AuspraegungID,
                Bezeichnung1 = artikel.Bezeichnung1,
                Bezeichnung2 = artikel.Bezeichnung2,

                Matchcode = artikel.Matchcode,
                Chargenpflicht = artikel.Chargenpflicht,
                Nachweispflicht = artikel.Nachweispflicht,
                Lagerfuehrung = artikel.Lagerfuehrung,
                PalettenetikettName = artikel.UserDefinedFields["USER_PalettenetikettName"].GetString(),
                PalettenetikettDrucker = artikel.UserDefinedFields["USER_PalettenetikettDrucker"].GetString(),
                PalettenetikettAnzahl = artikel.UserDefinedFields["USER_PalettenetikettAnzahl"].GetValue<int>(),
                PalettenetikettName2 = artikel.UserDefinedFields["USER_PalettenetikettName2"].GetString(),
                PalettenetikettDrucker2 = artikel.UserDefinedFields["USER_PalettenetikettDrucker2"].GetString(),
                PalettenetikettAnzahl2 = artikel.UserDefinedFields["USER_PalettenetikettAnzahl2"].GetValue<int>(),
            };
			// The VK name and printer fall back to the primary label values when their own field
			// is null or empty. For example, an empty USER_PalettenetikettNameVk with
			// USER_PalettenetikettName set to "PAL1" gives "PAL1" for both.
			config.PalettenetikettNameVk = string.IsNullOrEmpty(artikel.UserDefinedFields["USER_PalettenetikettNameVk"].GetString()) ? config.PalettenetikettName : artikel.UserDefinedFields["USER_PalettenetikettNameVk"].GetString();
			config.PalettenetikettDruckerVk = string.IsNullOrEmpty(artikel.UserDefinedFields["USER_PalettenetikettDruckerVk"].GetString()) ? config.PalettenetikettDrucker : artikel.UserDefinedFields["USER_PalettenetikettDruckerVk"].GetString();
			// The VK count is used only when it is greater than 0. A null or 0 value falls back to
			// PalettenetikettAnzahl, so a VK count of 0 combined with a primary count of 2 gives
			// 2, and a VK count of 3 gives 3.
			config.PalettenetikettAnzahlVk = artikel.UserDefinedFields["USER_PalettenetikettAnzahlVk"].GetValue<int>() > 0 ? artikel.UserDefinedFields["USER_PalettenetikettAnzahlVk"].GetValue<int>() : config.PalettenetikettAnzahl;

			// The parent-pallet report name is read from the key USER_VaterpalettenEtikettBericht,
			// whose wording differs from the property name.
			config.ArtikelVaterPalettenEtikettName= artikel.UserDefinedFields["USER_VaterpalettenEtikettBericht"].GetString();
            config.ArtikelVaterPalettenEtikettDrucker= artikel.UserDefinedFields["USER_VaterpalettenEtikettDrucker"].GetString();
            config.ArtikelVaterPalettenEtikettAnzahl= artikel.UserDefinedFields["USER_VaterpalettenEtikettAnzahl"].GetValue<int>();
            config.ArtikelVaterPalettenEtikettLadungstraegerKz= artikel.UserDefinedFields["USER_VaterpalettenEtikettLadungstraeger"].GetString();

            config.EANPalette = artikel.UserDefinedFields["USER_EANPalette"].GetString();
            config.EANUnterVP = artikel.UserDefinedFields["USER_EANUnterVP"].GetString();
            config.EANHandelseinheit = artikel.UserDefinedFields["USER_EANHandelseinheit"].GetString();
            
            config.NVENummernkreis = artikel.UserDefinedFields["USER_NVENummernkreis"].GetString();
                        
            // The conversion factors come from the article's standard properties, not from
            // user-defined fields, unlike VPVKUmrechnung and the other factors further down.
            config.MengeVKUmrechnung = artikel.UmrechnungsfaktorVK;
            config.MengeVPUmrechnung = artikel.UmrechnungsfaktorVPVK;
            config.MengeLagerUmrechnung = artikel.UmrechnungsFaktorLME;

            config.MengeBasisNKS = artikel.DezimalstellenBasis;
            config.MengeVKNKS = artikel.DezimalstellenVK;
            config.MengeVPNKS = artikel.DezimalstellenVK;
            config.MengeLagerNKS = artikel.DezimalstellenLager;

            config.MengeBasisEinheit = artikel.Basismengeneinheit;
            config.MengeVKEinheit = artikel.Verkaufsmengeneinheit;
            config.MengeVPEinheit = artikel.VerpackungseinheitVK;
            config.MengeLagerEinheit = artikel.Lagermengeneinheit;
            config.VPVKUmrechnung = artikel.UserDefinedFields["USER_VPVKUmrechnung"].GetValue<decimal>();
            config.UmrechnungPaletteVerbraucherVP = artikel.UserDefinedFields["USER_UmrechnungPaletteVerbraucherVP"].GetValue<decimal>();
            config.CUinVKME = artikel.UserDefinedFields["USER_CUinVKME"].GetValue<decimal>();
            config.UmrechnungHandelseinheit = artikel.UserDefinedFields["USER_UmrechnungHandelseinheit"].GetValue<decimal>();
            config.UmrechnungVerbrauchereinheit = artikel.UserDefinedFields["USER_UmrechnungVerbrauchereinheit"].GetValue<double>();
            // A missing value is turned into 0 before the cast to ArtikelMengenart.
            // MengeartVerbrauchereinheit on the next line takes the nullable short as it is, so a
            // missing value stays null there.
            config.MengeartHandelseinheit = (ArtikelMengenart)(artikel.UserDefinedFields["USER_MengeartHandelseinheit"].GetValue<short>() ?? 0);
            config.MengeartVerbrauchereinheit = artikel.UserDefinedFields["USER_MengeartVerbrauchereinheit"].GetValue<short>();
            config.VerbraucherEinheitME = artikel.UserDefinedFields["USER_VerbraucherEinheitME"].GetString();
            config.PaletteMengeIstAenderbar = artikel.UserDefinedFields["USER_PaletteMengeIstAenderbar"].GetValue<bool>();

            config.StckLage = artikel.UserDefinedFields["USER_StckLage"].GetValue<short>();
            config.Lagen = artikel.UserDefinedFields["USER_Lagen"].GetValue<short>();
            config.LageHoehe = artikel.UserDefinedFields["USER_LageHoehe"].GetValue<decimal>();

            // Gewichte
            config.GewichtBasisNetto = variant.UserDefinedFields["USER_GewichtBasisNetto"].GetValue<decimal>();
            config.GewichtBasisBrutto = variant.UserDefinedFields["USER_GewichtBasisBrutto"].GetValue<decimal>();
            config.GewichtLMENetto = variant.UserDefinedFields["USER_GewichtLMENetto"].GetValue<decimal>();
            config.GewichtLMEBrutto = variant.UserDefinedFields["USER_GewichtLMEBrutto"].GetValue<decimal>();
            config.GewichtVKNetto = variant.UserDefinedFields["USER_GewichtVKNetto"].GetValue<decimal>();
            config.GewichtVKBrutto = variant.UserDefinedFields["USER_GewichtVKBrutto"].GetValue<decimal>();
            config.GewichtVPNetto = variant.UserDefinedFields["USER_GewichtVPNetto"].GetValue<decimal>();
            config.GewichtVPBrutto = variant.UserDefinedFields["USER_GewichtVPBrutto"].GetValue<decimal>();

            return config;
        }
    }
}
