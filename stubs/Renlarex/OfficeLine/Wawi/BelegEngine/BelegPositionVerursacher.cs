// Stand-in for the Renlarex host type Renlarex.OfficeLine.Wawi.BelegEngine.BelegPositionVerursacher: a demand that a
// document position covers, with its base quantity.
namespace Renlarex.OfficeLine.Wawi.BelegEngine
{
    public class BelegPositionVerursacher
    {
        public decimal MengeBasis { get; set; }
        public Renlarex.OfficeLine.Wawi.Tools.DispositionBedarfsverursacher VerursacherTyp { get; set; }
        public int VerursacherHandle { get; set; }
        public int VerursacherSubHandle { get; set; }
        public int ReferenzHandle { get; set; }
        public int ReferenzSubHandle { get; set; }
            public Renlarex.OfficeLine.Shared.ParameterBag Bag { get; } = new Renlarex.OfficeLine.Shared.ParameterBag();
}
}
