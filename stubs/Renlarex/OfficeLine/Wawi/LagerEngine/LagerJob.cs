// Stand-in for the Renlarex host type Renlarex.OfficeLine.Wawi.LagerEngine.LagerJob: the stock job that groups the
// bookings saved together (ELBELORLagerplatzbuchungenJobs). Its number is drawn when it is made; the row is written with its
// first booking.
using System;
using Renlarex.OfficeLine.Engine;

namespace Renlarex.OfficeLine.Wawi.LagerEngine
{
    public class LagerJob
    {
        private readonly Mandant _man;

        public LagerJob(Mandant man, DateTime belegdatum, short belegjahr)
        {
            _man = man;
            Belegdatum = belegdatum;
            Belegjahr = belegjahr;
            Erfassungsdatum = belegdatum;
            JobHandle = man.MainDevice.GetTan("ELBELORLagerplatzbuchungenJobs", man.Id);
        }

        public int JobHandle { get; private set; }
        public DateTime Belegdatum { get; }
        public short Belegjahr { get; }
        public DateTime Erfassungsdatum { get; set; }
        public string Benutzer { get; set; }
        public string Standardtext { get; set; }
        internal bool Saved { get; set; }

        public Renlarex.OfficeLine.Shared.ApplicationStateInfo Errors { get; } = new Renlarex.OfficeLine.Shared.ApplicationStateInfo();

        /// <summary>Writes the job row now (a booking saved later joins it).</summary>
        public bool SaveJob()
        {
            try { EnsureSaved(); return true; }
            catch (Exception ex) { Errors.AppendError(25020, ex.Message); return false; }
        }

        internal void EnsureSaved()
        {
            if (Saved) return;
            var conn = _man.MainDevice.GenericConnection;
            var cmd = conn.CreateSqlStringCommand("INSERT INTO ELBELORLagerplatzbuchungenJobs (Mandant, Job, Erfassungsdatum, Belegjahr, Benutzer, Standardtext) VALUES (@Mandant, @Job, @Erfassungsdatum, @Belegjahr, @Benutzer, @Standardtext)");
            cmd.AppendInParameter("Mandant", typeof(short), _man.Id);
            cmd.AppendInParameter("Job", typeof(int), JobHandle);
            cmd.AppendInParameter("Erfassungsdatum", typeof(DateTime), Erfassungsdatum);
            cmd.AppendInParameter("Belegjahr", typeof(short), Belegjahr);
            cmd.AppendInParameter("Benutzer", typeof(string), Benutzer);
            cmd.AppendInParameter("Standardtext", typeof(string), Standardtext);
            cmd.ExecuteNonQuery();
            Saved = true;
        }
    }
}
