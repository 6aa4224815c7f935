// Stand-in for the Renlarex host: PpsRessourcenkopfItem (Renlarex.OfficeLine.Data.Entities.Main), a row of
// ELBELORPpsRessourcenKopf (bill of resources head) with its user-defined fields (USER_ columns).
namespace Renlarex.OfficeLine.Data.Entities.Main
{
    public class PpsRessourcenkopfItem : EntityItem
    {
        public short Mandant { get; set; }
        public string Artikelnummer { get; set; }
        public string Variante { get; set; }
        public int AuspraegungID { get; set; }
    }
}
