// Stand-in for the Renlarex host: the bins proposed for a quantity (Renlarex.OfficeLine.Wawi.LagerEngine.PlaetzeEintragCollection).
using System.Collections.Generic;

namespace Renlarex.OfficeLine.Wawi.LagerEngine
{
    public class PlaetzeEintragCollection : List<PlaetzeEintrag>
    {
    }
}
