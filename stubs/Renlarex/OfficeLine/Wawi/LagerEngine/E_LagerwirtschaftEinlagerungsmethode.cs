// Stand-in for the Renlarex host: the company's storage method setting (Renlarex.OfficeLine.Wawi.LagerEngine.E_LagerwirtschaftEinlagerungsmethode).
using System;
using System.Collections.Generic;

namespace Renlarex.OfficeLine.Wawi.LagerEngine
{
    public enum E_LagerwirtschaftEinlagerungsmethode
    {
        ChargenEinlagerung = 30
    }
}
