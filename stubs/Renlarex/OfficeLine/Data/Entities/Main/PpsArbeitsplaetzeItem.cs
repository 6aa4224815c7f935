// Stand-in for the Renlarex host: PpsArbeitsplaetzeItem (Renlarex.OfficeLine.Data.Entities.Main), a PPS work place, row of
// ELBELORPpsArbeitsplaetze, read by MainEntities.PpsArbeitsplaetze.GetItem(Arbeitsplatznummer, Mandant) with its user fields.
using Renlarex.OfficeLine.Data.Entities;

namespace Renlarex.OfficeLine.Data.Entities.Main
{
    public class PpsArbeitsplaetzeItem : EntityItem
    {
        public string Arbeitsplatznummer { get; set; }
        public short Mandant { get; set; }
    }
}
