// Stand-in for the Renlarex host type Renlarex.OfficeLine.Data.Entities.Main.LagerorteItem: a warehouse (row of ELBELORLagerorte).
namespace Renlarex.OfficeLine.Data.Entities.Main
{
    public class LagerorteItem : EntityItem
    {
        public short Mandant { get; set; }
        public string Lagerkennung { get; set; }
        public string Bezeichnung { get; set; }
        public string Lagertechnik { get; set; }
        public bool IstDispoLager { get; set; }
        public bool IstFremdlager { get; set; }
        public string WarenflussKZ { get; set; }
        public int? AnzahlDimension1 { get; set; }
        public int? AnzahlDimension2 { get; set; }
        public int? AnzahlDimension3 { get; set; }
        public bool Aktiv { get; set; }
    }
}
