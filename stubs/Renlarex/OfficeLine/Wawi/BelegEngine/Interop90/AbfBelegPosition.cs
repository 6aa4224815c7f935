// Stand-in for the Renlarex host: the COM wrapper AbfBelegPosition (Renlarex.OfficeLine.Wawi.BelegEngine.Interop90.AbfBelegPosition, interface
// OLAbfIBeleg90.AbfBelegPosition) over the document engine's BelegPosition that GetRealObject hands back.
namespace Renlarex.OfficeLine.Wawi.BelegEngine.Interop90
{
    public class AbfBelegPosition : OLAbfIBeleg90.AbfBelegPosition
    {
        private readonly Renlarex.OfficeLine.Wawi.BelegEngine.BelegPosition _real;
        public AbfBelegPosition(Renlarex.OfficeLine.Wawi.BelegEngine.BelegPosition real) { _real = real; }
        public Renlarex.OfficeLine.Wawi.BelegEngine.BelegPosition GetRealObject() => _real;
    }
}
