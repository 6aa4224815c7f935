// Stand-in for the Renlarex host: the article types of the disposition (Renlarex.OfficeLine.Pps.WawiFct.DispoArtikelTyp).
using System;
using System.Collections.Generic;

namespace Renlarex.OfficeLine.Pps.WawiFct
{
    public enum DispoArtikelTyp
    {
        Lagerung = 0,
        Fertigungsauftrag = 1,
        Fremdfertigung = 2,
        Umlagerung = 3
    }
}
