// Stand-in for the Renlarex host type Renlarex.OfficeLine.Data.Entities.Main.EKBelegePositionenChargenSet: batches of purchase document lines read by a query.
using System.Collections.Generic;

namespace Renlarex.OfficeLine.Data.Entities.Main
{
    public class EKBelegePositionenChargenSet : List<EKBelegePositionenChargenItem>
    {
    }
}
