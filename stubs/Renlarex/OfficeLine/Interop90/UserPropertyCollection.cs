// Stand-in for the Renlarex host: the COM wrapper of a user-field collection (Renlarex.OfficeLine.Interop90.UserPropertyCollection,
// interface OLSysIInterop90.UserPropertyCollection) over the collection that GetRealObject hands back.
using Renlarex.OfficeLine.Engine;

namespace Renlarex.OfficeLine.Interop90
{
    public class UserPropertyCollection : OLSysIInterop90.UserPropertyCollection
    {
        private readonly UserDefinedFieldCollection _fields;
        public UserPropertyCollection(UserDefinedFieldCollection fields) { _fields = fields; }
        public UserDefinedFieldCollection GetRealObject() => _fields;
    }
}
