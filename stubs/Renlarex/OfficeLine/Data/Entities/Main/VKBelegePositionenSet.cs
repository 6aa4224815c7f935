// Stand-in for the Renlarex host type Renlarex.OfficeLine.Data.Entities.Main.VKBelegePositionenSet: sales document lines read by a query.
using System.Collections.Generic;

namespace Renlarex.OfficeLine.Data.Entities.Main
{
    public class VKBelegePositionenSet : List<VKBelegePositionenItem>
    {
    }
}
