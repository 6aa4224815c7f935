// Stand-in for the Renlarex host: the customer data of an article, a row of ELBELORArtikelKunden
// (Renlarex.OfficeLine.Data.Entities.Main.ArtikelKundenItem).
namespace Renlarex.OfficeLine.Data.Entities.Main
{
    public class ArtikelKundenItem : EntityItem
    {
        public short Mandant { get; set; }
        public string Kunde { get; set; }
        public string Artikelnummer { get; set; }
        public int AuspraegungID { get; set; }
        public string Referenznummer { get; set; }
        public string ReferenznummerValue => Referenznummer ?? string.Empty;
        public string Bezeichnung1 { get; set; }
        public string Bezeichnung1Value => Bezeichnung1 ?? string.Empty;
        public string Bezeichnung2 { get; set; }
        public string Bezeichnung2Value => Bezeichnung2 ?? string.Empty;
    }
}
