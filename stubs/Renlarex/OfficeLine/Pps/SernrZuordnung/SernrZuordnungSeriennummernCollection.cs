// Stand-in for the Renlarex host: the serial numbers of a serial number assignment
// (Renlarex.OfficeLine.Pps.SernrZuordnung.SernrZuordnungSeriennummernCollection).
using System.Collections.Generic;

namespace Renlarex.OfficeLine.Pps.SernrZuordnung
{
    public class SernrZuordnungSeriennummernCollection : List<SernrZuordnungSeriennummerItem>
    {
    }
}
