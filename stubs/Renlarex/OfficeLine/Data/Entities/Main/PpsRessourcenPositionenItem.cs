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
            // members the availability check (101) reads: the resource (article) of the line, its variant and quantity
        public string Ressourcenummer { get; set; }
        public int? AuspraegungID { get; set; }
        public decimal? Menge { get; set; }
        public decimal? Umrechnungsfaktor { get; set; } = 1m;
}
}
