/*
 * Looks up, for one client, the overall period numbers of those periods whose number is among the
 * given months and whose start date lies in the given year, reading with readuncommitted and
 * returning them as an array.
 */
using System.Linq;

using belnetor.Sage100.Integration.Data;
using Renlarex.OfficeLine.Engine;

namespace belnetor.Sage100.Wawi.VerpackVerordnung.Helper
{
    public static class PeriodenHelper
    {
        public static int[] GetPerioden(Mandant mandant, short jahr, int[] monate)
        {
            var sql = "select mp.PeriodeGesamt from ELBELORMandantenPerioden mp with (readuncommitted) where mp.Mandant = @Mandant and YEAR(mp.Beginn) = @jahr and mp.Periode in @monate";
            return GenericDeviceDapper.Query<int>(mandant.MainDevice, sql, new { Mandant = mandant.Id, jahr, monate }).ToArray();
        }
    }
}
