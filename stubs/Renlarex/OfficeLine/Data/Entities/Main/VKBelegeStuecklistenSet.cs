// Stand-in for the Renlarex host: a list of sales parts-list lines (Renlarex.OfficeLine.Data.Entities.Main.VKBelegeStuecklistenSet).
using System.Collections.Generic;

namespace Renlarex.OfficeLine.Data.Entities.Main
{
    public class VKBelegeStuecklistenSet : List<VKBelegeStuecklistenItem>
    {
    }
}
