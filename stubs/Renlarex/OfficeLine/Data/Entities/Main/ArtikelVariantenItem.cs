// Stand-in for the Renlarex host type Renlarex.OfficeLine.Data.Entities.Main.ArtikelVariantenItem: a variant of an article (row of ELBELORArtikelVarianten).
namespace Renlarex.OfficeLine.Data.Entities.Main
{
    public class ArtikelVariantenItem : EntityItem
    {
        public string Artikelnummer { get; set; }
        public short Mandant { get; set; }
        public int AuspraegungID { get; set; }
        public decimal? LetzterEK { get; set; }
        public decimal? MittlererEK { get; set; }
        public decimal? KalkulatorischerEK { get; set; }
        /// <summary>The variant has accessory links (ELBELORArtikelVarianten.HatZubehoer, -1 = yes).</summary>
        public short? HatZubehoer { get; set; }
        public short HatZubehoerValue => HatZubehoer ?? 0;
        public string EANNummer { get; set; }
        public string EANNummerValue => EANNummer ?? string.Empty;
        /// <summary>The weight of one stock unit (ELBELORArtikelVarianten.GewichtLME), 0 when not set.</summary>
        public decimal? GewichtLME { get; set; }
        public decimal GewichtLMEValue => GewichtLME ?? 0;
    }
}
