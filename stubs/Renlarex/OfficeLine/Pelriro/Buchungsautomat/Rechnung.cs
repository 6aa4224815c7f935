// Stand-in for the Renlarex host: an invoice handed over to financial accounting (Renlarex.OfficeLine.Pelriro.Buchungsautomat.Rechnung).
using System;

namespace Renlarex.OfficeLine.Pelriro.Buchungsautomat
{
    public class Rechnung
    {
        /// <summary>Booking period, year * 1000 + period.</summary>
        public int Periode { get; set; }

        public DateTime BuchungsDatum { get; set; }
    }
}
