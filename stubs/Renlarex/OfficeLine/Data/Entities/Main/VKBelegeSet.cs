// Stand-in for the Renlarex host type Renlarex.OfficeLine.Data.Entities.Main.VKBelegeSet: documents read by a query.
using System.Collections.Generic;

namespace Renlarex.OfficeLine.Data.Entities.Main
{
    public class VKBelegeSet : List<VKBelegeItem>
    {
    }
}
