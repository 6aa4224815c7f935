// Stand-in for the Renlarex host: functions of the stock engine (Renlarex.OfficeLine.Wawi.LagerEngine.BasicFunctions.BasicFunctions).
using System;
using Renlarex.OfficeLine.Engine;

namespace Renlarex.OfficeLine.Wawi.LagerEngine.BasicFunctions
{
    public static class BasicFunctions
    {
        /// <summary>Dates the central stock movement log of a job. The stand-in keeps no movement log besides the
        /// bookings themselves (ELBELORLagerplatzbuchungen), so there is nothing to date.</summary>
        public static void UpdateDatumLagerBewegungsProtokoll(Mandant mandant, int jobHandle, DateTime datum)
        {
        }
    }
}
