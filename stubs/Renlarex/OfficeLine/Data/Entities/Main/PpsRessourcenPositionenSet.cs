// Stand-in for the Renlarex host type Renlarex.OfficeLine.Data.Entities.Main.PpsRessourcenPositionenSet: resource positions read by a query.
using System.Collections.Generic;

namespace Renlarex.OfficeLine.Data.Entities.Main
{
    public class PpsRessourcenPositionenSet : List<PpsRessourcenPositionenItem>
    {
    }
}
