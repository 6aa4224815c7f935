// Stand-in for the Renlarex host: RabattlistenArtikelItem (Renlarex.OfficeLine.Data.Entities.Main), an article discount
// of a discount list, row of ELBELORRabattlistenArtikel (057).
namespace Renlarex.OfficeLine.Data.Entities.Main
{
    public class RabattlistenArtikelItem : EntityItem
    {
        public short Mandant { get; set; }
        public int ID { get; set; }
        public int? ListeID { get; set; }
        public string Artikelnummer { get; set; }
        public int? AuspraegungID { get; set; }
        public decimal? AbMenge { get; set; }
        public decimal? Rabattsatz { get; set; }
        public string ArtikelnummerValue => Artikelnummer ?? string.Empty;
        public int AuspraegungIDValue => AuspraegungID ?? 0;
        public decimal AbMengeValue => AbMenge ?? 0;
        public decimal RabattsatzValue => Rabattsatz ?? 0;
    }
}
