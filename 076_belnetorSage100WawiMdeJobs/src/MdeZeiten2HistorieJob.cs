/*
 * Moves Rueckmeldung records whose DatumZeitEnde is older than the configured days into history.
 * Execute holds the job-wide "MDE-Zeiten" semaphore, loads the keys and runs Process for each with
 * a progress meter. Process locks the record by its key, loads it, saves it as history and then
 * deletes the live record.
 */
using System;
using System.Linq;
using belnetor.Mde;
using belnetor.Sage100.Integration;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.Wawi.Mde.Jobs.Properties;
using Renlarex.Core.MultiUser;
using Renlarex.OfficeLine.Engine;

namespace belnetor.Sage100.Wawi.Mde.Jobs
{
    public class MdeZeiten2HistorieJob : PrepareExecuteProcessBase
    {
        public const string SemphoreHistorie = "MDE-Zeiten";
        public const string SemaphoreMdeRueckmeldung = "MDE-Rueckmeldung";
        private readonly short _days = 0;
        private readonly int _selectTopData = 0;

        public MdeZeiten2HistorieJob(Mandant man, short days = 90, int selectTopData = 0) :
            base(man)
        {
            _days = days;
            _selectTopData = selectTopData;
        }

        public override void Execute()
        {
            using (Mandant.MultiUserServiceMain.AquireSemaphore(SemphoreHistorie,
                
                SemaphoreLockMode.TestExclusif))
            {
                var keys = Data.MdeHistorieJobData.GetZeiten2Historie(Mandant, _days, _selectTopData).ToList();

                Message.DoMeterInit(Resources.InfoProcessingMdeZeiten2Historie, keys.Count);
                foreach (var key in keys)
                {
                    Process(key);
                    Message.DoMeterUpdate();
                }
                Message.DoMeterRemove();
            }
        }

        /// <summary>
        /// A record is looked up by four values from the key: its own id, the machine, the
        /// reference Beleg and the reference position.
        /// </summary>
        public void Process(MdeRueckmeldungKey key)
        {
            try
            {
                using (Semaphore s = Mandant.MultiUserServiceMain.AquireSemaphore(key.ToParameterString(), SemaphoreLockMode.TestExclusif))
                {
                    // A record locked elsewhere is skipped silently and left for a later run.
                    if (s.Failed)
                        return;

                    var rm = MdeRueckmeldungenData.Get(
                        Mandant.MainDevice.RealConnection(),
                        Mandant.MainDevice.RealTransaction(),
                        Mandant.Id,
                        key.MDERueckmeldungID, key.MachineID, key.ReferenzBelId, key.ReferenzBelPosID);

                    if (rm == null)
                        return;

                    // Saving the history copy comes before the delete, so the record is never
                    // removed without its archived copy.
                    MdeRueckmeldungenData.Save(
                        Mandant.MainDevice.RealConnection(),
                        Mandant.MainDevice.RealTransaction(),
                        rm,
                        TableMode.History);

                    MdeRueckmeldungenData.Delete(
                        Mandant.MainDevice.RealConnection(),
                        Mandant.MainDevice.RealTransaction(),
                        rm);
                }
            }
            catch (Exception ex)
            {
                // The exception is logged and rethrown, which ends Execute's loop for the
                // remaining keys.
                TraceLog.LogException(ex);
                throw;
            }
        }

        public override void Prepare()
        {
        }
    }
}
