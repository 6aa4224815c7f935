// Stand-in for the Renlarex host: a serial number entry of a stock position
// (Renlarex.OfficeLine.Wawi.LagerEngine.SeriennummernEintrag).
using System;

namespace Renlarex.OfficeLine.Wawi.LagerEngine
{
    public class SeriennummernEintrag
    {
        public string Seriennummer { get; set; } = string.Empty;
        public int BestandsHandle { get; set; }

        public SeriennummernEintrag Clone() => (SeriennummernEintrag)MemberwiseClone();
    }
}
