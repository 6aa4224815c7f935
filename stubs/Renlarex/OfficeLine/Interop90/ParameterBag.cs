// Stand-in for the Renlarex host: the COM wrapper of a parameter bag (Renlarex.OfficeLine.Interop90.ParameterBag,
// interface OLSysIInterop90.ParameterBag) over the .NET ParameterBag that GetRealObject hands back.
namespace Renlarex.OfficeLine.Interop90
{
    public class ParameterBag : OLSysIInterop90.ParameterBag
    {
        private readonly Renlarex.OfficeLine.Shared.ParameterBag _bag;
        public ParameterBag(Renlarex.OfficeLine.Shared.ParameterBag bag) { _bag = bag; }
        public Renlarex.OfficeLine.Shared.ParameterBag GetRealObject() => _bag;
    }
}
