// Stand-in for the Renlarex host type Renlarex.OfficeLine.Data.Entities.Main.PpsFaBelegeBedarfVerursacherSet.
using System.Collections.Generic;

namespace Renlarex.OfficeLine.Data.Entities.Main
{
    public class PpsFaBelegeBedarfVerursacherSet : List<PpsFaBelegeBedarfVerursacherItem> { }
}
