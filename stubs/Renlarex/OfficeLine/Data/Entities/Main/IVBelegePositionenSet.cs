// Stand-in for the Renlarex host type Renlarex.OfficeLine.Data.Entities.Main.IVBelegePositionenSet: count-list lines read by a query.
using System.Collections.Generic;

namespace Renlarex.OfficeLine.Data.Entities.Main
{
    public class IVBelegePositionenSet : List<IVBelegePositionenItem>
    {
    }
}
