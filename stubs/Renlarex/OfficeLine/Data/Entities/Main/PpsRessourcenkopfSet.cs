// Stand-in for the Renlarex host type Renlarex.OfficeLine.Data.Entities.Main.PpsRessourcenkopfSet: resource heads read by a query.
using System.Collections.Generic;

namespace Renlarex.OfficeLine.Data.Entities.Main
{
    public class PpsRessourcenkopfSet : List<PpsRessourcenkopfItem>
    {
    }
}
