// Stand-in for the Renlarex host: RabattlistenItem (Renlarex.OfficeLine.Data.Entities.Main), a discount list, row of
// ELBELORRabattlisten, read by MainEntities.Rabattlisten.GetItem(Mandant, ID) (057).
using System;

namespace Renlarex.OfficeLine.Data.Entities.Main
{
    public class RabattlistenItem : EntityItem
    {
        public short Mandant { get; set; }
        public int ID { get; set; }
        public DateTime? GueltigVon { get; set; }
        public DateTime? GueltigBis { get; set; }
        public DateTime GueltigVonValue => GueltigVon ?? default(DateTime);
        public DateTime GueltigBisValue => GueltigBis ?? default(DateTime);
    }
}
