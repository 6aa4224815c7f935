// Stand-in for the Renlarex host: the kinds of feedback position records (Renlarex.OfficeLine.Shared.EnumRuecksper).
using System;
using System.Collections.Generic;

namespace Renlarex.OfficeLine.Shared
{
    public enum EnumRuecksper
    {
        BelegpositionBeleg = 0,
        BelegpositionPreset = 1,
        BelegpositionSplit = 2
    }
}
