/*
 * Moves old MDE Belege out of the live tables into history. Execute holds a job-wide semaphore,
 * gathers Beleg keys from the main table or view and from up to three optional extra views, then
 * calls Process for each key while driving the progress meter. Process locks the single Beleg,
 * loads it, saves a history copy and deletes the live rows, all on the Mandant's current
 * connection and transaction.
 */
using System;
using System.Collections.Generic;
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
    public class MdeBelege2HistorieJob : PrepareExecuteProcessBase
    {
        /// <summary>
        /// Job-wide semaphore name; it differs from the one MdeZeiten2HistorieJob takes, so the two
        /// jobs do not lock each other through it.
        /// </summary>
        public const string SemphoreHistorie = "MDE-Historie";
        public const string SemaphoreMdeBeleg = "MDE-Beleg";
        private readonly bool _includeSollbelege;
        private readonly string _tableView;
        /// <summary>
        /// Each of these views that is set adds keys queried with Sollbelege included and without
        /// the IstVerarbeitet check, using the same day cutoff and top cap. With a cap of 100 and
        /// all three views set, up to 400 keys result, and a key found twice is listed twice.
        /// </summary>
        public string TableViewDeleteSollbelegeVk { get; set; }
        public string TableViewDeleteSollbelegeEk { get; set; }
        public string TableViewDeleteSollbelegePps { get; set; }
        private readonly short _days = 0;
        private readonly int _selectTopData = 0;

        public MdeBelege2HistorieJob(Mandant man, short days = 90, bool includeSollbelege = true,
                        string tableView = "abaMdeBelege", int selectTopData = 0) : 
            base(man)
        {
            _days = days;
            _includeSollbelege = includeSollbelege;
            _tableView = tableView;
            _selectTopData = selectTopData;
        }

        public override void Execute()
        {
            using (Mandant.MultiUserServiceMain.AquireSemaphore(SemphoreHistorie,
                
                SemaphoreLockMode.TestExclusif))
            {
                // The main query returns only processed Belege (checkIstVerarbeitet true); whether
                // Sollbelege are included depends on the constructor flag.
                var keys = Data.MdeHistorieJobData.GetBelege2Historie(Mandant, _days, _includeSollbelege, _tableView, _selectTopData, true).ToList();

                if (!string.IsNullOrWhiteSpace(TableViewDeleteSollbelegeVk))
                    keys.AddRange(Data.MdeHistorieJobData.GetBelege2Historie(Mandant, _days, true, TableViewDeleteSollbelegeVk, _selectTopData, false));
                if (!string.IsNullOrWhiteSpace(TableViewDeleteSollbelegeEk))
                    keys.AddRange(Data.MdeHistorieJobData.GetBelege2Historie(Mandant, _days, true, TableViewDeleteSollbelegeEk, _selectTopData, false));
                if (!string.IsNullOrWhiteSpace(TableViewDeleteSollbelegePps))
                    keys.AddRange(Data.MdeHistorieJobData.GetBelege2Historie(Mandant, _days, true, TableViewDeleteSollbelegePps, _selectTopData, false));

                Message.DoMeterInit(Resources.InfoProcessingMdeBelege2Historie, keys.Count);
                foreach (var key in keys)
                {
                    Process(key);
                    Message.DoMeterUpdate();
                }
                Message.DoMeterRemove();
            }
        }

        public void Process(MdeBelegKey belegKey)
        {
            try
            {
                using (Semaphore s = Mandant.MultiUserServiceMain.AquireSemaphore(
                    belegKey.ToParameterString(), SemaphoreLockMode.TestExclusif))
                {
                    // A Beleg locked elsewhere is skipped without error and stays in the live
                    // tables for a later run.
                    if (s.Failed)
                        return;

                    var mdeBeleg = MdeBelegeData.Get(
                        Mandant.MainDevice.RealConnection(),
                        Mandant.MainDevice.RealTransaction(),
                        Mandant.Id,
                        belegKey.SessionID,
                        belegKey.MachineID,
                        belegKey.MdeBelID);

                    if (mdeBeleg == null)
                        return;

                    // The history copy must be written before the delete below; swapping the two
                    // would remove the Beleg without an archived copy.
                    MdeBelegeData.Save(
                        Mandant.MainDevice.RealConnection(), 
                        Mandant.MainDevice.RealTransaction(), 
                        mdeBeleg, 
                        TableMode.History);

                    // Deletes the live rows only (TableMode.All makes no copy first); the history
                    // copy saved above stays.
                    MdeBelegeData.Delete(
                        Mandant.MainDevice.RealConnection(), 
                        Mandant.MainDevice.RealTransaction(),
                        Mandant.Id,
                        mdeBeleg.SessionID,
                        mdeBeleg.MachineID,
                        mdeBeleg.MdeBelID,
                        TableMode.All);
                }
            }
            catch (Exception ex)
            {
                // Rethrowing ends the loop in Execute, so the remaining keys wait for the next
                // run.
                TraceLog.LogException(ex);
                throw;
            }
        }

        public override void Prepare()
        {
        }
    }
}
