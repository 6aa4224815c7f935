// Stand-in for the Renlarex host: the COM wrapper of a production order position
// (Renlarex.OfficeLine.Pps.Fertigungsauftrag.Interop90.FaBelegPosition, interface OLPpsIFa90.FaBelegPosition) over the .NET
// Fertigungsauftrag.BelegPosition that GetRealObject hands back.
namespace Renlarex.OfficeLine.Pps.Fertigungsauftrag.Interop90
{
    public class FaBelegPosition : OLPpsIFa90.FaBelegPosition
    {
        private readonly Renlarex.OfficeLine.Pps.Fertigungsauftrag.BelegPosition _position;
        public FaBelegPosition(Renlarex.OfficeLine.Pps.Fertigungsauftrag.BelegPosition position) { _position = position; }
        public Renlarex.OfficeLine.Pps.Fertigungsauftrag.BelegPosition GetRealObject() => _position;
    }
}
