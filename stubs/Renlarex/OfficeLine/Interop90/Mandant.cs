// Stand-in for the Renlarex host: the COM wrapper of a company (Renlarex.OfficeLine.Interop90.Mandant, interface
// OLSysIInterop90.Mandant) over the .NET Mandant that GetRealObject hands back.
namespace Renlarex.OfficeLine.Interop90
{
    public class Mandant : OLSysIInterop90.Mandant
    {
        private readonly Renlarex.OfficeLine.Engine.Mandant _man;
        public Mandant(Renlarex.OfficeLine.Engine.Mandant man) { _man = man; }
        public Renlarex.OfficeLine.Engine.Mandant GetRealObject() => _man;
        public object colUserProperties(string className) => new UserPropertyCollection(_man.UserDefinedFieldManager.GetUserDefinedFields(className));
    }
}
