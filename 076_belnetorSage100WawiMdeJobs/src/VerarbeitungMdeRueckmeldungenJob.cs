/*
 * Automatically processes MDE Rueckmeldung records. Execute holds the same "MDE-Autoverarbeitung"
 * semaphore as VerarbeitungMdeBelegeJob. It first resets old errors when ErrorResetMinutes is
 * positive, then takes a second semaphore and lets MdeBuildPpsMdeRueckmeldung select and process
 * the records itself. Unlike the Beleg job, errors are reset before processing rather than after.
 */
using System;
using belnetor.Mde;
using belnetor.Sage100.Integration;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.Wawi.Mde.BuildersMdeRm;
using belnetor.Sage100.Wawi.Mde.Jobs.Properties;
using Renlarex.Core.MultiUser;
using Renlarex.OfficeLine.Engine;

namespace belnetor.Sage100.Wawi.Mde.Jobs
{
    public class VerarbeitungMdeRueckmeldungenJob : PrepareExecuteProcessBase
    {
        public const string SemphoreAutoverarbeiten = "MDE-Autoverarbeitung";
        public const string SemaphoreMdeRueckmeldungen = "MDE-Rückmeldungen";
        /// <summary>
        /// A value of 0 or less disables the reset; the parameterless constructor leaves it at 0
        /// and sets no top cap.
        /// </summary>
        public readonly short ErrorResetMinutes = 0;
        public readonly short ErrorResetMinutesWait = 5;
        private readonly int _selectTopData = 0;

        public VerarbeitungMdeRueckmeldungenJob(Mandant man) :
            base(man)
        {
        }

        public VerarbeitungMdeRueckmeldungenJob(Mandant man,
            short errorResetMinutes,
            short errorResetMinutesWait,
            int selectTopData) :
            base(man)
        {
            ErrorResetMinutes = errorResetMinutes;
            ErrorResetMinutesWait = errorResetMinutesWait;
            _selectTopData = selectTopData;
        }

        public override void Execute()
        {
            using (Mandant.MultiUserServiceMain.AquireSemaphore(SemphoreAutoverarbeiten,

                SemaphoreLockMode.TestExclusif))
            {
                ResetErrorMdeRueckmeldungen();
                ProcessMdeRueckmeldungen();
            }
        }

        private void ResetErrorMdeRueckmeldungen()
        {
            if (ErrorResetMinutes <= 0) 
                return;

            Message.DoMeterInit(Resources.InfoResetErrorMdeRueckmeldungen, 1);
            // ClearError receives the GetMitarbeiternummer result for the current user name and
            // both minute settings.
            MdeRueckmeldungenData.ClearError(
                Mandant.MainDevice.RealConnection(),
                Mandant.MainDevice.RealTransaction(),
                Mandant.Id,
                Mandant.GetMitarbeiternummer(Mandant.Benutzer.Name),
                ErrorResetMinutes,
                ErrorResetMinutesWait);
            Message.DoMeterRemove();
        }

        private void ProcessMdeRueckmeldungen()
        {
            // The meter is started with a total of 0, since no record count is taken here.
            Message.DoMeterInit(Resources.InfoProcessingMdeRueckmeldungen, 0);

            try
            {
                using (Semaphore s = Mandant.MultiUserServiceMain.AquireSemaphore(SemaphoreMdeRueckmeldungen,
                    SemaphoreLockMode.TestExclusif))
                {
                    // When another process holds the processing semaphore, this run does nothing.
                    if (s.Failed)
                        return;

                    // The builder receives the job's Errors collection and the top cap, and
                    // chooses the records itself.
                    MdeBuildPpsMdeRueckmeldung rm = new MdeBuildPpsMdeRueckmeldung(Mandant, Errors, _selectTopData);
                    rm.Execute();
                }
            }
            catch (Exception ex)
            {
                // Failures are logged and rethrown to the caller of Execute.
                TraceLog.LogException(ex);
                throw;
            }
        }

        public override void Prepare()
        {
        }
    }
}
