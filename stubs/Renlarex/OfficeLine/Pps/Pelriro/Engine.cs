// Stand-in for the Renlarex host: the accounting engine of production (Renlarex.OfficeLine.Pps.Pelriro.Engine).
using System;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;

namespace Renlarex.OfficeLine.Pps.Pelriro
{
    public class Engine
    {
        private readonly Mandant _mandant;

        public Engine(Mandant mandant, DateTime datum)
        {
            _mandant = mandant;
            Datum = datum;
        }

        public DateTime Datum { get; }
        public ApplicationStateInfo Errors { get; } = new ApplicationStateInfo();

        /// <summary>Reverses the finance transfer of a feedback. The stand-in host has no accounting module and hands
        /// feedbacks to no finance system, so there is no transfer to reverse.</summary>
        public bool StornoFibuUebergabe(short mandantenJahr, int rueckmeldungsHandle) => true;
    }
}
