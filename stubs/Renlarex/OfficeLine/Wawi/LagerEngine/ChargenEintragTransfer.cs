// Stand-in for the Renlarex host: one batch entry of a stock booking as the data service transfers it
// (Renlarex.OfficeLine.Wawi.LagerEngine.ChargenEintragTransfer).
using System;
using Renlarex.OfficeLine.Shared;

namespace Renlarex.OfficeLine.Wawi.LagerEngine
{
    public class ChargenEintragTransfer
    {
        public string Charge { get; set; }
        public decimal Menge { get; set; }
        public int BestandsHandle { get; set; }
        public decimal Bestand { get; set; }
        public string Lagermengeneinheit { get; set; }
        public string Langtext { get; set; }
        public DateTime? Verfallsdatum { get; set; }
        public ParameterBag GARRITIXProperties { get; set; } = new ParameterBag();
    }
}
