// Stand-in for the Renlarex host type Renlarex.OfficeLine.Data.Entities.Main.LagerplaetzeItem: a storage bin (row of ELBELORLagerplaetze).
namespace Renlarex.OfficeLine.Data.Entities.Main
{
    public class LagerplaetzeItem : EntityItem
    {
        public int PlatzID { get; set; }
        public short Mandant { get; set; }
        public string Lagerkennung { get; set; }
        public string Kurzbezeichnung { get; set; }
        public string KurzbezeichnungValue => Kurzbezeichnung ?? string.Empty;
        public string Platzbezeichnung { get; set; }
        public int? Dimension1 { get; set; }
        public int? Dimension2 { get; set; }
        public int? Dimension3 { get; set; }
        public short? Dimensionsebene { get; set; }
        public string LagerkennungValue => Lagerkennung ?? string.Empty;
        public string PlatzbezeichnungValue => Platzbezeichnung ?? string.Empty;
    }
}
