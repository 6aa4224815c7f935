// Stand-in for the Renlarex host: PreislistenArtikelItem (Renlarex.OfficeLine.Data.Entities.Main), an article price of
// a price list, row of ELBELORPreislistenArtikel (057).
namespace Renlarex.OfficeLine.Data.Entities.Main
{
    public class PreislistenArtikelItem : EntityItem
    {
        public short Mandant { get; set; }
        public int ID { get; set; }
        public int? ListeID { get; set; }
        public string Artikelnummer { get; set; }
        public int? AuspraegungID { get; set; }
        public decimal? AbMenge { get; set; }
        public decimal? Einzelpreis { get; set; }
        public int ListeIDValue => ListeID ?? 0;
        public string ArtikelnummerValue => Artikelnummer ?? string.Empty;
        public int AuspraegungIDValue => AuspraegungID ?? 0;
        public decimal AbMengeValue => AbMenge ?? 0;
        public decimal EinzelpreisValue => Einzelpreis ?? 0;
    }
}
