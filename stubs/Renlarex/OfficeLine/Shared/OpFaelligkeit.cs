// Stand-in for the Renlarex host: due dates of open items (Renlarex.OfficeLine.Shared.OpFaelligkeit): the base date
// plus the days of a payment condition.
using System;

namespace Renlarex.OfficeLine.Shared
{
    public static class OpFaelligkeit
    {
        public static DateTime CalcFaelligkeit(DateTime basisdatum, short tage) => basisdatum.AddDays(tage);
    }
}
