// Stand-in for the Renlarex host type Renlarex.OfficeLine.Data.Entities.Main.EKBelegePositionenBedarfVerursacherSet.
using System.Collections.Generic;

namespace Renlarex.OfficeLine.Data.Entities.Main
{
    public class EKBelegePositionenBedarfVerursacherSet : List<EKBelegePositionenBedarfVerursacherItem> { }
}
