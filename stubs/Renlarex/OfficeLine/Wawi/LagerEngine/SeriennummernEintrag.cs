// Stand-in for the Renlarex host type Renlarex.OfficeLine.Wawi.LagerEngine.SeriennummernEintrag: one serial number on a
// stock position.
namespace Renlarex.OfficeLine.Wawi.LagerEngine
{
    public class SeriennummernEintrag
    {
        public string Seriennummer { get; set; } = string.Empty;
        public int BestandsHandle { get; set; }
        /// <summary>Whether the serial number is assigned to the position, and its further values (097).</summary>
        public bool IstZugeordnet { get; set; }
        public Renlarex.OfficeLine.Shared.ParameterBag Bag { get; } = new Renlarex.OfficeLine.Shared.ParameterBag();

        public SeriennummernEintrag Clone() => (SeriennummernEintrag)MemberwiseClone();
    }
}
