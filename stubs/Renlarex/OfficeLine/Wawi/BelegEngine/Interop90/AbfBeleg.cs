// Stand-in for the Renlarex host: the COM wrapper AbfBeleg (Renlarex.OfficeLine.Wawi.BelegEngine.Interop90.AbfBeleg, interface
// OLAbfIBeleg90.AbfBeleg) over the document engine's Beleg that GetRealObject hands back.
namespace Renlarex.OfficeLine.Wawi.BelegEngine.Interop90
{
    public class AbfBeleg : OLAbfIBeleg90.AbfBeleg
    {
        private readonly Renlarex.OfficeLine.Wawi.BelegEngine.Beleg _real;
        public AbfBeleg(Renlarex.OfficeLine.Wawi.BelegEngine.Beleg real) { _real = real; }
        public Renlarex.OfficeLine.Wawi.BelegEngine.Beleg GetRealObject() => _real;
    }
}
