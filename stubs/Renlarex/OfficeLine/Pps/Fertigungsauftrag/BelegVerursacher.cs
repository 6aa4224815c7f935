// Stand-in for the Renlarex host type Renlarex.OfficeLine.Pps.Fertigungsauftrag.BelegVerursacher: one originator
// (demand) of a production order, kept in ELBELORPpsFaBelegeBedarfVerursacher.
using Renlarex.OfficeLine.Wawi.Basic;

namespace Renlarex.OfficeLine.Pps.Fertigungsauftrag
{
    public class BelegVerursacher : BedarfVerursacherBasis
    {
        public decimal Menge { get; set; }
            public BelegVerursacher() { }
        public BelegVerursacher(Renlarex.OfficeLine.Engine.Mandant man, int belegHandle) { BelegHandle = belegHandle; }
        public int BelegHandle { get; set; }
        public Renlarex.OfficeLine.Shared.ParameterBag Bag { get; } = new Renlarex.OfficeLine.Shared.ParameterBag();
}
}
