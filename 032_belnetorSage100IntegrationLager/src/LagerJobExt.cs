using belnetor.Sage100.Integration.Data;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Wawi.LagerEngine;

namespace belnetor.Sage100.Integration.Lager
{
    public static class LagerJobExt
    {
        /// <summary>
        /// Speichert den Job 'job' und korrigiert gleichzeitig einen Sage Fehler, bei dem der Benutzer bei Aufträgen auf NULL geschrieben wird
        /// </summary>
        /// <param name="job"></param>
        /// <param name="man"></param>
        /// <returns></returns>
        public static bool SaveJobBenutzerFix(this LagerJob job, Renlarex.OfficeLine.Engine.Mandant man)
        {
            // A failed save is turned into an exception, so this method never returns false.
            if (!job.SaveJob())
                throw new OfficeLineException(job.Errors.GetDescriptionSummary());
            // A job handle of 0 means only a stock movement was booked, with no storage-place
            // booking, so there is no job row to correct.
            if (job.JobHandle == 0)
                return true; //nur Lagerbewegung, keine Lagerplatzbuchung, daher keine JobHandle

            // Writes the job's user back after the save, because the save can leave the user as
            // NULL on orders.
            GenericDeviceDapper.Execute(man.MainDevice, "update ELBELORLagerplatzbuchungenJobs set Benutzer = @benutzer where Mandant = @manId and Job = @job", new { manId = man.Id, job = job.JobHandle, benutzer = job.Benutzer });
            return true;
        }
    }
}
