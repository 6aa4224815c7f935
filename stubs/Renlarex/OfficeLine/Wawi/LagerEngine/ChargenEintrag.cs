// Stand-in for the Renlarex host type Renlarex.OfficeLine.Wawi.LagerEngine.ChargenEintrag: one batch and its quantity
// on a stock position (stock row BestandsHandle).
namespace Renlarex.OfficeLine.Wawi.LagerEngine
{
    public class ChargenEintrag
    {
        public string Charge { get; set; } = string.Empty;
        public decimal Menge { get; set; }
        public int BestandsHandle { get; set; }
        public System.DateTime? Verfallsdatum { get; set; }
        public string Langtext { get; set; }

        public ChargenEintrag Clone() => (ChargenEintrag)MemberwiseClone();
    }
}
