// Stand-in for the Renlarex host: a stock booking job of the stock engine (Renlarex.OfficeLine.Wawi.LagerEngine.LagerJob).
using System;
using Renlarex.OfficeLine.Engine;

namespace Renlarex.OfficeLine.Wawi.LagerEngine
{
    public class LagerJob
    {
        public LagerJob(Mandant mandant, DateTime datum, short jahr)
        {
            Mandant = mandant;
            Datum = datum;
            Jahr = jahr;
        }

        public Mandant Mandant { get; }
        public DateTime Datum { get; }
        public short Jahr { get; }
        public DateTime Erfassungsdatum { get; set; }
        public string Benutzer { get; set; }
        public string Standardtext { get; set; }
    }
}
