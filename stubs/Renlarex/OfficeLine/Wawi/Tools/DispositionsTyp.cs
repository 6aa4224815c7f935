// Stand-in for the Renlarex host: the types of disposition entries (Renlarex.OfficeLine.Wawi.Tools.DispositionsTyp).
using System;
using System.Collections.Generic;

namespace Renlarex.OfficeLine.Wawi.Tools
{
    public enum DispositionsTyp
    {
        Fertigungsauftrag = 80
    }
}
