// Stand-in for the Renlarex host: a stock job, the header that groups stock bookings, stored in
// ELBELORLagerplatzbuchungenJobs (Renlarex.OfficeLine.Wawi.LagerEngine.LagerJob).
using System;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;

namespace Renlarex.OfficeLine.Wawi.LagerEngine
{
    public class LagerJob
    {
        private readonly Mandant _mandant;

        public LagerJob() { }

        public LagerJob(Mandant mandant, DateTime datum, short mandantenJahr, bool readOnly)
        {
            _mandant = mandant;
            Erfassungsdatum = datum.Date;
            MandantenJahr = mandantenJahr;
        }

        public LagerJob(Mandant mandant, DateTime belegdatum, short belegjahr) : this(mandant, belegdatum, belegjahr, false) { }

        /// <summary>The number of a saved job.</summary>
        public int JobHandle { get; set; }
        /// <summary>The number a new job is saved under (from the TAN counter).</summary>
        public int JobHandleNew { get; set; }
        public short MandantenJahr { get; set; }
        public DateTime Erfassungsdatum { get; set; }
        public string Benutzer { get; set; } = string.Empty;
        public string Standardtext { get; set; } = string.Empty;
        public string Memo { get; set; } = string.Empty;
        public ApplicationStateInfo Errors { get; } = new ApplicationStateInfo();

        /// <summary>Writes the job row once; JobHandle becomes JobHandleNew.</summary>
        public bool SaveJob()
        {
            if (JobHandle == 0) JobHandle = JobHandleNew != 0 ? JobHandleNew : _mandant.MainDevice.GetTan("ELBELORLagerplatzbuchungenJobs", _mandant.Id);
            var conn = _mandant.MainDevice.GenericConnection;
            if (conn.Lookup.RowExists("Job", "ELBELORLagerplatzbuchungenJobs", "Mandant = " + _mandant.Id + " AND Job = " + JobHandle)) return true;
            var cmd = conn.CreateSqlStringCommand("INSERT INTO ELBELORLagerplatzbuchungenJobs (Mandant, Job, Jahr, Erfassungsdatum, Benutzer, Standardtext, Memo) "
                                                 + "VALUES (@man, @job, @jahr, @datum, @benutzer, @text, @memo)");
            cmd.AppendInParameter("man", typeof(short), _mandant.Id);
            cmd.AppendInParameter("job", typeof(int), JobHandle);
            cmd.AppendInParameter("jahr", typeof(short), MandantenJahr);
            cmd.AppendInParameter("datum", typeof(DateTime), Erfassungsdatum);
            cmd.AppendInParameter("benutzer", typeof(string), Benutzer);
            cmd.AppendInParameter("text", typeof(string), Standardtext);
            cmd.AppendInParameter("memo", typeof(string), Memo);
            cmd.ExecuteNonQuery();
            return true;
        }

        /// <summary>Takes back every booking of the job (stock restored) and deletes the job.</summary>
        public bool DeleteJob()
        {
            var job = JobHandle != 0 ? JobHandle : JobHandleNew;
            if (job == 0) return true;
            var conn = _mandant.MainDevice.GenericConnection;
            var ids = new System.Collections.Generic.List<int>();
            using (var r = conn.ExecuteReader("SELECT BuchungsID FROM ELBELORLagerplatzbuchungen WHERE Mandant = " + _mandant.Id + " AND JobID = " + job))
                while (r.Read()) ids.Add(Convert.ToInt32(r.GetValue(0)));
            foreach (var id in ids) LagerplatzBuchung.Undo(_mandant, id);
            conn.ExecuteNonQuery("DELETE FROM ELBELORLagerplatzbuchungenJobs WHERE Mandant = " + _mandant.Id + " AND Job = " + job);
            return true;
        }
    }
}
