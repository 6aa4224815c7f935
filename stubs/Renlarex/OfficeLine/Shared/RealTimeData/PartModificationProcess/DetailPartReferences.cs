// Stand-in for the Renlarex host type Renlarex.OfficeLine.Shared.RealTimeData.PartModificationProcess.DetailPartReferences:
// the detail panels of a screen part.
using System.Collections.Generic;

namespace Renlarex.OfficeLine.Shared.RealTimeData.PartModificationProcess
{
    public class DetailPartReferences : List<DetailPartReference>
    {
    }
}
