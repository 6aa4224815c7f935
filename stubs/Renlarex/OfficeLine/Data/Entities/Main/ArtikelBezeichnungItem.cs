// Stand-in for the Renlarex host type Renlarex.OfficeLine.Data.Entities.Main.ArtikelBezeichnungItem: the descriptions of
// an article in one language (row of ELBELORArtikelBezeichnung), read by 019's pallet labels.
namespace Renlarex.OfficeLine.Data.Entities.Main
{
    public class ArtikelBezeichnungItem : EntityItem
    {
        public string Artikelnummer { get; set; }
        public short Mandant { get; set; }
        public string Sprache { get; set; }
        public string Bezeichnung1 { get; set; }
        public string Bezeichnung2 { get; set; }
        public string Bezeichnung1Value => Bezeichnung1 ?? string.Empty;
        public string Bezeichnung2Value => Bezeichnung2 ?? string.Empty;
    }
}
