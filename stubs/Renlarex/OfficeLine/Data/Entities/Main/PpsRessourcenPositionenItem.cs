// Stand-in for the Renlarex host: PpsRessourcenPositionenItem (Renlarex.OfficeLine.Data.Entities.Main), a row of
// ELBELORPpsRessourcenPositionen (bill of resources position) with its user-defined fields (USER_ columns).
namespace Renlarex.OfficeLine.Data.Entities.Main
{
    public class PpsRessourcenPositionenItem : EntityItem
    {
        public short Mandant { get; set; }
        public string Artikelnummer { get; set; }
        public string Variante { get; set; }
        public int AuspraegungIDKopf { get; set; }
        public int Position { get; set; }
    }
}
