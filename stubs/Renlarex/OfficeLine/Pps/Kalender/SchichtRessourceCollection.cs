// Stand-in for the Renlarex host: the resources the shift calendar is read for (Renlarex.OfficeLine.Pps.Kalender.SchichtRessourceCollection).
using System.Collections.Generic;

namespace Renlarex.OfficeLine.Pps.Kalender
{
    public class SchichtRessourceCollection : List<SchichtRessource>
    {
    }
}
