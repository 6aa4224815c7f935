// Stand-in for the Renlarex host type Renlarex.OfficeLine.Data.Entities.Main.ArtikelItem: an article (row of ELBELORArtikel).
namespace Renlarex.OfficeLine.Data.Entities.Main
{
    public class ArtikelItem : EntityItem
    {
        public string Artikelnummer { get; set; }
        public short Mandant { get; set; }
        public string Matchcode { get; set; }
        public string MatchcodeValue => Matchcode ?? string.Empty;
        public string Artikelgruppe { get; set; }
        public string Hauptartikelgruppe { get; set; }
        public string Vaterartikelgruppe { get; set; }
        public string Lagermengeneinheit { get; set; }
        public short? Chargenpflicht { get; set; }
        public short ChargenpflichtValue => Chargenpflicht.GetValueOrDefault();
        public short? Nachweispflicht { get; set; }
        public short NachweispflichtValue => Nachweispflicht.GetValueOrDefault();
        public string Entnahmeverfahren { get; set; }
        public string Bezeichnung1 { get; set; }
        public string Bezeichnung2 { get; set; }
        public string Basismengeneinheit { get; set; }
        public string BasismengeneinheitValue => Basismengeneinheit ?? string.Empty;
        public short? DezimalstellenBasis { get; set; }
        public short DezimalstellenBasisValue => DezimalstellenBasis.GetValueOrDefault();
        public short? PreiseinheitVK { get; set; }
        public short PreiseinheitVKValue => PreiseinheitVK ?? 1;
        /// <summary>Decimals of the article's prices (the company default of 2; 255 = none set).</summary>
        public short DezimalstellenPreis { get; set; } = 2;
        // 060 (labels)
        public string Bezeichnung1Value => Bezeichnung1 ?? string.Empty;
        // 063 (labels): the article's variant definition
        public string Variante { get; set; }
        public bool Aktiv { get; set; }
        public string VarianteValue => Variante ?? string.Empty;
        public string Langtext { get; set; }
        public string Dimensionstext { get; set; }
        public string DimensionstextValue => Dimensionstext ?? string.Empty;
        public string Hersteller { get; set; }
        public string HArtikelnummer { get; set; }
        public string HArtikelnummerValue => HArtikelnummer ?? string.Empty;
        public decimal? UmrechnungsfaktorVK { get; set; }
        public decimal? UmrechnungsfaktorVPVK { get; set; }
        public decimal? UmrechnungsFaktorLME { get; set; }
        public short? DezimalstellenVK { get; set; }
        public short? DezimalstellenLager { get; set; }
        public string LagermengeneinheitValue => Lagermengeneinheit ?? string.Empty;
        public string Verkaufsmengeneinheit { get; set; }
        public string VerpackungseinheitVK { get; set; }
        public int? PlatzID { get; set; }
        public bool IstRabattfaehig { get; set; }
        public bool IstVerkaufsartikel { get; set; }
        public short DezimalstellenLagerValue => DezimalstellenLager.GetValueOrDefault();
    }
}
