// Stand-in for the Renlarex host type Renlarex.OfficeLine.Wawi.LagerEngine.LagerJob: the stock job that groups the
// bookings saved together (ELBELORLagerplatzbuchungenJobs). Its number is drawn when it is made; the row is written with its
// first booking. DeleteJob takes its bookings back.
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

        public LagerJob(Mandant man, DateTime belegdatum, short belegjahr, bool readOnly) : this(man, belegdatum, belegjahr) { }

        /// <summary>Set to the number of an existing job to work on that job.</summary>
        public int JobHandle { get; set; }

        /// <summary>The number the job is saved under when the caller draws it: it becomes the job's number.</summary>
        public int JobHandleNew
        {
            get => JobHandle;
            set { if (value != 0 && !Saved) JobHandle = value; }
        }

        public string Memo { get; set; } = string.Empty;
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

        /// <summary>Takes back every booking of the job (the bins' stock restored, the rows deleted) and deletes the job.</summary>
        public bool DeleteJob()
        {
            try
            {
                var conn = _man.MainDevice.GenericConnection;
                var ids = new System.Collections.Generic.List<int>();
                using (var r = conn.ExecuteReader("SELECT BuchungsID FROM ELBELORLagerplatzbuchungen WHERE Mandant = " + _man.Id + " AND Job = " + JobHandle))
                    while (r.Read()) ids.Add(r.GetInt32("BuchungsID"));
                foreach (var id in ids) LagerplatzBuchung.Undo(_man, id);
                conn.ExecuteNonQuery("DELETE FROM ELBELORLagerplatzbuchungenJobs WHERE Mandant = " + _man.Id + " AND Job = " + JobHandle);
                Saved = false;
                return true;
            }
            catch (Exception ex)
            {
                Errors.AppendError(25020, ex.Message);
                return false;
            }
        }

        internal void EnsureSaved()
        {
            if (Saved) return;
            var conn = _man.MainDevice.GenericConnection;
            // a job already written (by an earlier save) is joined, not written again
            if (conn.Lookup.RowExists("Job", "ELBELORLagerplatzbuchungenJobs", "Mandant = " + _man.Id + " AND Job = " + JobHandle)) { Saved = true; return; }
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
