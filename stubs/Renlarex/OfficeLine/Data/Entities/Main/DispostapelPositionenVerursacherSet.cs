// Stand-in for the Renlarex host type Renlarex.OfficeLine.Data.Entities.Main.DispostapelPositionenVerursacherSet.
using System.Collections.Generic;

namespace Renlarex.OfficeLine.Data.Entities.Main
{
    public class DispostapelPositionenVerursacherSet : List<DispostapelPositionenVerursacherItem> { }
}
