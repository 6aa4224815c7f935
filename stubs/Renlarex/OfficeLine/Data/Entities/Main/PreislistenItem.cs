// Stand-in for the Renlarex host: PreislistenItem (Renlarex.OfficeLine.Data.Entities.Main), a price list, row of
// ELBELORPreislisten, read by MainEntities.Preislisten.GetItem(Mandant, ID) (057).
using System;

namespace Renlarex.OfficeLine.Data.Entities.Main
{
    public class PreislistenItem : EntityItem
    {
        public short Mandant { get; set; }
        public int ID { get; set; }
        public DateTime? GueltigVon { get; set; }
        public DateTime? GueltigBis { get; set; }
        public short? DezimalstellenPreis { get; set; }
        public DateTime GueltigVonValue => GueltigVon ?? default(DateTime);
        public DateTime GueltigBisValue => GueltigBis ?? default(DateTime);
        public short DezimalstellenPreisValue => DezimalstellenPreis ?? 0;
    }
}
