// Stand-in for the Renlarex host: a reference from an address to a use (e.g. Verweis "Mandant" = the company's own
// address), a row of ELBELORAdressenVerweise (Renlarex.OfficeLine.Data.Entities.Main.AdressenverweiseItem).
namespace Renlarex.OfficeLine.Data.Entities.Main
{
    public class AdressenverweiseItem : EntityItem
    {
        public short Mandant { get; set; }
        public int Adresse { get; set; }
        public int Kategorie { get; set; }
        public string Verweis { get; set; }
    }
}
