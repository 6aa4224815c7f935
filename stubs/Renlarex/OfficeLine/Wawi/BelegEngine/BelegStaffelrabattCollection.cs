// Stand-in for the Renlarex host type Renlarex.OfficeLine.Wawi.BelegEngine.BelegStaffelrabattCollection.
using System.Collections.Generic;

namespace Renlarex.OfficeLine.Wawi.BelegEngine
{
    public class BelegStaffelrabattCollection : List<BelegStaffelrabatt>
    {
    }
}
