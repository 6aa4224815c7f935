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
        /// <summary>The storage place of the batch and its further values (USER_… fields, timestamp) (097).</summary>
        public int PlatzId { get; set; }
        public Renlarex.OfficeLine.Shared.ParameterBag Bag { get; } = new Renlarex.OfficeLine.Shared.ParameterBag();

        public ChargenEintrag Clone() => (ChargenEintrag)MemberwiseClone();
    }
}
