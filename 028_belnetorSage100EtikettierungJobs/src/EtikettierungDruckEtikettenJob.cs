/*
 * Prints labels that are still unprinted, as a background job that one instance at a time can run
 * through a multi-user semaphore. Execute takes the semaphore and calls Process, which loads the
 * current client's unprinted labels over the main device's connection and transaction. Process
 * groups the labels by print job id and sends each group to its own print manager in background
 * mode. Prepare does nothing.
 */
namespace belnetor.Sage100.Etikettierung.Jobs
{
    using System;
    using System.Linq;
    using Renlarex.Core.MultiUser;
    using Renlarex.OfficeLine.Engine;
    using belnetor.Sage100.Etikettierung.Jobs.Properties;
    using belnetor.Sage100.Integration;
    using belnetor.Sage100.Integration.Data;
    using belnetor.Sage100.Wawi.Etikettierung;
    using belnetor.Sage100.Wawi.Etikettierung.BusinessLogic;
    using belnetor.Sage100.Wawi.Etikettierung.Data;

    /// <summary>
    /// Druckt Etiketten, welche über das Hintergrundmodul noch nicht gedruckt wurden.
    /// </summary>
    public class EtikettierungDruckEtikettenJob : PrepareExecuteProcessBase
    {
        #region Properties

        public const string SemphoreAutoverarbeiten = "Etikettierung: Druck von nicht gedruckten Etiketten";

        #endregion Properties

        #region Contructors

        public EtikettierungDruckEtikettenJob(Mandant man)
            : base(man)
        {
        }

        #endregion Contructors

        #region Methods

        public override void Execute()
        {
            // ExclusiveWithoutWait does not wait: if another run holds the semaphore, this run
            // returns at once, and the using block releases the semaphore after Process ends.
            using (Semaphore sem = this.Mandant.MultiUserServiceMain.AquireSemaphore(SemphoreAutoverarbeiten, SemaphoreLockMode.ExclusiveWithoutWait))
            {
                if (sem.Failed) return;

                // The progress meter is set up with a total of 1 for the whole run.
                Message.DoMeterInit(Resources.InfoProcessingPrintEtiketten, 1);

                Process();
            }
        }

        private void Process()
        {
            try
            {
                var etis = EtikettenDruckData.GetEtikettenListUngedruckt(Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(), Mandant.Id);

                if (etis.Any())
                {
                    // Each group becomes one Print call, so labels from three print job ids lead
                    // to three calls.
                    var jobIds = etis.GroupBy(p => p.DruckJobId);

                    foreach (var item in jobIds)
                    {
                        // The ConnID of the group's first label is used for every label in the
                        // group.
                        int connId = item.First().ConnID;
                        int jobId = item.First().DruckJobId;

                        // Each group gets a new manager, so its DruckEtiketten list holds only
                        // that group's labels.
                        var manager = new EtikettenDruckManager(Mandant, Mandant.Benutzer.Name, EtikettModes.Backgrund, false);
                        manager.DruckEtiketten.AddRange(item);
                        manager.Print(connId, jobId, false);
                    }
                }
            }
            catch (Exception)
            {
                throw;
            }
        }

        public override void Prepare()
        { }

        #endregion Methods
    }
}
