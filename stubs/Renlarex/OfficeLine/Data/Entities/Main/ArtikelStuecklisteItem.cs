// Stand-in for the Renlarex host type Renlarex.OfficeLine.Data.Entities.Main.ArtikelStuecklisteItem: one element of an
// article's bill of materials (row of ELBELORArtikelStueckliste).
namespace Renlarex.OfficeLine.Data.Entities.Main
{
    public class ArtikelStuecklisteItem
    {
        public string Stueckliste { get; set; }
        public string Element { get; set; }
        public int AuspraegungID { get; set; }
        public decimal? Menge { get; set; }
        public int Sortierung { get; set; }
    }
}
