// Stand-in for the Renlarex host: a list of VKBelegarten rows (Renlarex.OfficeLine.Data.Entities.Main.VKBelegartenSet).
using System.Collections.Generic;

namespace Renlarex.OfficeLine.Data.Entities.Main
{
    public class VKBelegartenSet : List<VKBelegartenItem>
    {
    }
}
