// Stand-in for the Renlarex host: the COM wrapper of a message list (Renlarex.OfficeLine.Interop90.ErrorCollection,
// interface OLSysIInterop90.ErrorCollection) over the .NET ApplicationStateInfo that GetRealObject hands back.
namespace Renlarex.OfficeLine.Interop90
{
    public class ErrorCollection : OLSysIInterop90.ErrorCollection
    {
        private readonly Renlarex.OfficeLine.Shared.ApplicationStateInfo _errors;
        public ErrorCollection(Renlarex.OfficeLine.Shared.ApplicationStateInfo errors) { _errors = errors; }
        public Renlarex.OfficeLine.Shared.ApplicationStateInfo GetRealObject() => _errors;
    }
}
