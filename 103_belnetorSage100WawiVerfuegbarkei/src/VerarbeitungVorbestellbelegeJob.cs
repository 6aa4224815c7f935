/*
 * Runs availability processing for pre-order documents (Vorbestellbelege) under a write semaphore
 * held for the whole job. Execute gets the document IDs from VorbestellbelegData.Get2Verarbeiten,
 * filtered by SourceBelIds, and hands each ID to ProcessBeleg while a progress meter advances.
 * ProcessBeleg takes a second write semaphore for that one document, loads it and passes it to
 * Process, which runs a VerfuegbarkeitBuildBeleg through Initialize, Prepare and Execute in that
 * order. An exception for one document is logged and rethrown, so it ends the whole loop.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Renlarex.Core.MultiUser;
using Renlarex.OfficeLine.Engine;
using belnetor.Sage100.Integration;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Logging;

using belnetor.Sage100.Wawi.Verfuegbarkeit;
using belnetor.Sage100.Wawi.Verfuegbarkeit.Builders;
using belnetor.Sage100.Wawi.Verfuegbarkeit.Vorbestellbeleg;
using Renlarex.OfficeLine.Engine.Jobs;

namespace belnetor.Sage100.Wawi.Verfuegbarkeit.Jobs
{
    public class VerarbeitungVorbestellbelegeJob : PrepareExecuteProcessBase
    {
        /// <summary>
        /// Job-wide lock name; a second run that cannot get it sees Failed and returns at once.
        /// </summary>
        public const string SemphoreAutoverarbeiten = "Vorbestellbelege-Autoverarbeitung";
        public const string SemaphoreMdeBeleg = "Vorbestellbeleg";

        /// <summary>
        /// IDs passed to Get2Verarbeiten as an array; starts as an empty list and is replaced by
        /// SetSourceBelIds.
        /// </summary>
        public List<int> SourceBelIds { get; set; } = new List<int>();

        public VerarbeitungVorbestellbelegeJob(Mandant man)
        : base(man)
        {

        }
        #region IActivityProcess Members
        public override void Execute()
        {
            using (var sem = Mandant.MultiUserServiceMain.AquireSemaphore(SemphoreAutoverarbeiten, SemaphoreLockMode.Write))
            {
                // When the lock is held elsewhere, nothing is loaded and no meter is shown.
                if (sem.Failed) return;

                try
                {
                    var liste = VorbestellbelegData.Get2Verarbeiten(Mandant.MainDevice.RealConnection(),
                                                                     Mandant.MainDevice.RealTransaction(),
                                                                     Mandant.Id,
                                                                     SourceBelIds.ToArray()).ToList();
                    // The meter total is the list count, and each document then adds one step; for
                    // example, 5 IDs give 5 updates.
                    Message.DoMeterInit(Properties.Resources.InfoProcessingVorbestellbelege, liste.Count);
                    foreach (var belid in liste)
                    {
                        ProcessBeleg(belid);
                        Message.DoMeterUpdate();
                    }
                    sem.Dispose();
                }
                catch (Exception exception)
                {
                    // Reached when a document fails, because ProcessBeleg rethrows; the remaining
                    // documents wait for a later run, and Execute itself returns normally.
                    TraceLog.LogException(exception);
                }
                // Runs both after success and after a caught exception, so the meter is removed
                // either way.
                Message.DoMeterRemove();
            }
        }

        public void SetSourceBelIds(List<int> sourceBelIds) => SourceBelIds = sourceBelIds;

        private void ProcessBeleg(int belid)
        {
            try
            {
                // Lock name per document, for example "Vorbestellbeleg: 42"; a document locked
                // elsewhere is skipped without error, and the meter still advances.
                using (var semaphore = Mandant.MultiUserServiceMain.AquireSemaphore(string.Format("{0}: {1}", SemaphoreMdeBeleg, belid),
                                                                     SemaphoreLockMode.Write))
                {
                    if (semaphore.Failed) return;

                    var beleg = VorbestellbelegData.Get(Mandant.MainDevice.RealConnection(),
                                                    Mandant.MainDevice.RealTransaction(),
                                                    Mandant.Id,
                                                    belid);
                    Process(beleg);
                    semaphore.Dispose();
                }


            }
            catch (Exception exception)
            {
                TraceLog.LogException(exception);
                // Rethrowing passes the failure to Execute, which stops the loop there.
                throw;
            }
        }



        private void Process(Vorbestellbeleg.Vorbestellbeleg beleg)
        {
            var builder = new VerfuegbarkeitBuildBeleg();
            // The builder receives the job's Errors, so its findings collect on this job.
            builder.Initialize(Mandant, beleg, Errors);
            try
            {
                builder.Prepare();
                builder.Execute();
            }
            catch (Exception exception)
            {
                TraceLog.LogException(exception);
                throw;
            }
        }
        #endregion

        /// <summary>
        /// Empty; all work happens in Execute.
        /// </summary>
        public override void Prepare()
        {

        }

    }
}
