// Stand-in for the Renlarex host: a batch entry of a stock position, batch number and quantity
// (Renlarex.OfficeLine.Wawi.LagerEngine.ChargenEintrag).
using System;

namespace Renlarex.OfficeLine.Wawi.LagerEngine
{
    public class ChargenEintrag
    {
        public string Charge { get; set; } = string.Empty;
        public decimal Menge { get; set; }
        public int BestandsHandle { get; set; }

        public ChargenEintrag Clone() => (ChargenEintrag)MemberwiseClone();
    }
}
