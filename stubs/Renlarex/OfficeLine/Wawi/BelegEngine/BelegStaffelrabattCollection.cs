// Stand-in for the Renlarex host: the tiered discount lines of a document (Renlarex.OfficeLine.Wawi.BelegEngine.BelegStaffelrabattCollection).
using System.Collections.Generic;

namespace Renlarex.OfficeLine.Wawi.BelegEngine
{
    public class BelegStaffelrabattCollection : List<BelegStaffelrabatt>
    {
    }
}
