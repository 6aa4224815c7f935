// Stand-in for the Renlarex host: the kinds of production feedback (Renlarex.OfficeLine.Pps.Tool.RueckmeldungArten).
using System;
using System.Collections.Generic;

namespace Renlarex.OfficeLine.Pps.Tool
{
    public enum RueckmeldungArten : short
    {
        // the values of ELBELORPpsRueckmeldungen.Typ
        Arbeitsplatz = 1,
        Material = 2,
        Artikel = 6,
        Verschnitt = 7,
        Werkzeug = 8
    }
}
