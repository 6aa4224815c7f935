// Stand-in for the Renlarex host: the stock effect of a movement (Renlarex.OfficeLine.Wawi.LagerEngine.Lagerwirkung).
using System;
using System.Collections.Generic;

namespace Renlarex.OfficeLine.Wawi.LagerEngine
{
    public enum Lagerwirkung
    {
        Zugang = 1,
        Abgang = 2
    }
}
