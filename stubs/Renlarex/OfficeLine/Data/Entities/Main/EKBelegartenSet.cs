// Stand-in for the Renlarex host: a list of EKBelegarten rows (Renlarex.OfficeLine.Data.Entities.Main.EKBelegartenSet).
using System.Collections.Generic;

namespace Renlarex.OfficeLine.Data.Entities.Main
{
    public class EKBelegartenSet : List<EKBelegartenItem>
    {
    }
}
