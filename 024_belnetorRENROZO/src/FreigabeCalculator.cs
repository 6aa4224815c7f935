/*
 * Combines a current and a new release status: a current Frei lets the new status through
 * unchanged, and any other current status yields whichever of the two has the lower underlying
 * value.
 */
using System;
using System.Linq;
using belnetor.RENROZO.Properties;
using belnetor.Shared;
using belnetor.Shared.Data;
using Dapper;

namespace belnetor.RENROZO
{
    public class FreigabeCalculator
    {
        public static FreigabeStatus GetFreigabestatus(FreigabeStatus currentStatus, FreigabeStatus newStatus)
        {
            if (currentStatus == FreigabeStatus.Frei)
                return newStatus;

            return (FreigabeStatus)Convert.ToInt16(Math.Min(Convert.ToInt16(currentStatus), Convert.ToInt16(newStatus)));
        }
    }
}
