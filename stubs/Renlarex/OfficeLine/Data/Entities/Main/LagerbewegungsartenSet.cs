// Stand-in for the Renlarex host: a list of Lagerbewegungsarten rows (Renlarex.OfficeLine.Data.Entities.Main.LagerbewegungsartenSet).
using System.Collections.Generic;

namespace Renlarex.OfficeLine.Data.Entities.Main
{
    public class LagerbewegungsartenSet : List<LagerbewegungsartenItem>
    {
    }
}
