// Stand-in for the Renlarex host type Renlarex.OfficeLine.Data.Entities.Main.GruppenItem: a group of a group type (row of
// ELBELORGruppen, e.g. type 40008 shipping methods); as text it is its description, as the host shows it.
using Renlarex.OfficeLine.Data.Entities;

namespace Renlarex.OfficeLine.Data.Entities.Main
{
    public class GruppenItem : EntityItem
    {
        public int Typ { get; set; }
        public string Gruppe { get; set; }
        public int? GruppeInt { get; set; }
        public short Mandant { get; set; }
        public string Bezeichnung { get; set; }

        public override string ToString() => Bezeichnung ?? string.Empty;
    }
}
