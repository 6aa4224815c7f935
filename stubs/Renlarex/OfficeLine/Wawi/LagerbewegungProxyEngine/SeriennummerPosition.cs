// Stand-in for the Renlarex host: the serial-number line of the stock assistant with its place and value bag
// (Renlarex.OfficeLine.Wawi.LagerbewegungProxyEngine).
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Wawi.LagerEngine;

namespace Renlarex.OfficeLine.Wawi.LagerbewegungProxyEngine
{
    public class SeriennummerPosition
    {
        public string Seriennummer { get; set; }
        public int PlatzHandle { get; set; }
        public string Kurzbezeichnung { get; set; }
        public int BestandsHandle { get; set; }
        public ParameterBag Bag { get; } = new ParameterBag();

        /// <summary>The serial number as an entry of a stock position, with its timestamp.</summary>
        public SeriennummernEintrag ToEintrag()
        {
            var eintrag = new SeriennummernEintrag { Seriennummer = Seriennummer, BestandsHandle = BestandsHandle, IstZugeordnet = true };
            if (Bag.ExistParameter("Timestamp")) eintrag.Bag.StringValues["Timestamp"] = Bag.StringValues["Timestamp"];
            return eintrag;
        }
    }
}
