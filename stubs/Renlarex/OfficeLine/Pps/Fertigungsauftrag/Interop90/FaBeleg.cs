// Stand-in for the Renlarex host: the COM wrapper of a production order (Renlarex.OfficeLine.Pps.Fertigungsauftrag.Interop90.FaBeleg,
// interface OLPpsIFa90.FaBeleg) over the .NET Fertigungsauftrag.Beleg that GetRealObject hands back.
namespace Renlarex.OfficeLine.Pps.Fertigungsauftrag.Interop90
{
    public class FaBeleg : OLPpsIFa90.FaBeleg
    {
        private readonly Renlarex.OfficeLine.Pps.Fertigungsauftrag.Beleg _beleg;
        public FaBeleg(Renlarex.OfficeLine.Pps.Fertigungsauftrag.Beleg beleg) { _beleg = beleg; }
        public Renlarex.OfficeLine.Pps.Fertigungsauftrag.Beleg GetRealObject() => _beleg;
    }
}
