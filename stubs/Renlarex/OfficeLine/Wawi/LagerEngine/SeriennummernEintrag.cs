// Stand-in for the Renlarex host type Renlarex.OfficeLine.Wawi.LagerEngine.SeriennummernEintrag: one serial number on a
// stock position.
namespace Renlarex.OfficeLine.Wawi.LagerEngine
{
    public class SeriennummernEintrag
    {
        public string Seriennummer { get; set; } = string.Empty;
        public int BestandsHandle { get; set; }

        public SeriennummernEintrag Clone() => (SeriennummernEintrag)MemberwiseClone();
    }
}
