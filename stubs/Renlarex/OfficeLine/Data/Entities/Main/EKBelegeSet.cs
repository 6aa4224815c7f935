// Stand-in for the Renlarex host type Renlarex.OfficeLine.Data.Entities.Main.EKBelegeSet: documents read by a query.
using System.Collections.Generic;

namespace Renlarex.OfficeLine.Data.Entities.Main
{
    public class EKBelegeSet : List<EKBelegeItem>
    {
    }
}
