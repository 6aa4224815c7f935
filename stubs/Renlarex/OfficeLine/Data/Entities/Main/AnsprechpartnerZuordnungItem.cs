// Stand-in for the Renlarex host type Renlarex.OfficeLine.Data.Entities.Main.AnsprechpartnerZuordnungItem: the contact assigned to an address for a kind of document (row of ELBELORAnsprechpartnerZuordnung).
namespace Renlarex.OfficeLine.Data.Entities.Main
{
    public class AnsprechpartnerZuordnungItem
    {
        public int Adresse { get; set; }
        public int Typ { get; set; }
        public short Mandant { get; set; }
        public int AnsprechpartnerValue { get; set; }
    }
}
