/*
 * Automatically processes captured MDE Belege. Execute holds the "MDE-Autoverarbeitung" semaphore,
 * which VerarbeitungMdeRueckmeldungenJob also takes. It processes the due Belege, resets old
 * errors when configured and finally deletes scanned positions. ProcessMdeBeleg locks one Beleg,
 * checks its Belegart Command and an optional wait time, loads it and passes it to Process.
 * Process builds an engine through BuildEngineFactory from the Command's type parameter and runs
 * Prepare, Execute and Print; an engine failure is stored on the Beleg instead of being thrown.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using belnetor.Mde;
using belnetor.Sage100.Integration;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.Wawi.Mde.Builders;
using belnetor.Sage100.Wawi.Mde.Jobs.Data;
using belnetor.Sage100.Wawi.Mde.Jobs.Properties;

using NLog;
using Renlarex.Core.MultiUser;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;

namespace belnetor.Sage100.Wawi.Mde.Jobs
{
    public class VerarbeitungMdeBelegeJob : PrepareExecuteProcessBase
    {
        public const string SemphoreAutoverarbeiten = "MDE-Autoverarbeitung";
        public const string SemaphoreMdeBeleg = "MDE-Beleg";

        /// <summary>
        /// With this constructor ErrorResetMinutes stays 0, so the error reset is skipped, and no
        /// top cap applies.
        /// </summary>
        public VerarbeitungMdeBelegeJob(Mandant man) :
            base(man)
        {
        }

        public VerarbeitungMdeBelegeJob(Mandant man,
            short errorResetMinutes,
            short errorResetMinutesWait,
            int selectTopData) :
            base(man)
        {
            ErrorResetMinutes = errorResetMinutes;
            ErrorResetMinutesWait = errorResetMinutesWait;
            _selectTopData = selectTopData;
        }

        /// <summary>
        /// A value of 0 or less disables ResetErrorMdeBelege; otherwise it is passed to ClearError
        /// together with ErrorResetMinutesWait.
        /// </summary>
        public readonly short ErrorResetMinutes = 0;

        public readonly short ErrorResetMinutesWait = 5;

        private readonly int _selectTopData = 0;

        public override void Execute()
        {
            using (Mandant.MultiUserServiceMain.AquireSemaphore(SemphoreAutoverarbeiten,

                SemaphoreLockMode.TestExclusif))
            {
                var mdeKeys = VerarbeitungMdeBelegeJobData.GetBelege2Verarbeiten(Mandant, _selectTopData).ToList();

                ExecuteMdeBelege(mdeKeys);
                ResetErrorMdeBelege();
                ClearGescanntePosMdeBelegeVerarbeitet();
            }
        }

        public void ProcessMdeBeleg(MdeBelegKey belegKey)
        {
            try
            {
                using (Semaphore s = Mandant.MultiUserServiceMain.AquireSemaphore(
                    belegKey.ToParameterString(), SemaphoreLockMode.TestExclusif))
                {
                    if (s.Failed)
                        return;

                    var mdeBelegart = MdeBelegartData.Get(
                        Mandant.MainDevice.RealConnection(),
                        Mandant.MainDevice.RealTransaction(),
                        belegKey.MdeBelegkennzeichen, true
                    );

                    // Belege whose Belegart Command lacks the "Version:=Sage100" marker are left
                    // untouched.
                    if (!string.IsNullOrWhiteSpace(mdeBelegart.Command) &&
                        mdeBelegart.Command.Contains("Version:=Sage100"))
                    {
                        // With a wait of 60 seconds and a creation time of 10:00:00 derived from
                        // MdeBelID, a run at 10:00:30 returns early and the Beleg is tried again
                        // in a later run.
                        int waitSeconds = Expression.GetParameter(mdeBelegart.Command, "WaitSecondsProcess").ToInt32();
                        if (waitSeconds > 0)
                            if (DateTime.Now < MdeBelegKey.GetCreateDate(belegKey.MdeBelID).AddSeconds(waitSeconds))
                                return;

                        var mdeBeleg = MdeBelegeData.Get(
                                            Mandant.MainDevice.RealConnection(),
                                            Mandant.MainDevice.RealTransaction(),
                                            Mandant.Id,
                                            belegKey.SessionID,
                                            belegKey.MachineID,
                                            belegKey.MdeBelID);

                        Process(mdeBeleg, mdeBelegart);
                    }
                }
            }
            catch (Exception ex)
            {
                // Only failures before the engine runs reach here, because Process catches engine
                // errors; rethrowing stops the loop in ExecuteMdeBelege.
                TraceLog.LogException(ex);
                throw;
            }
       }

        private void ExecuteMdeBelege(List<MdeBelegKey> mdeKeys)
        {
            Message.DoMeterInit(Resources.InfoProcessingMdeBelege, mdeKeys.Count);
            foreach (var key in mdeKeys)
            {
                ProcessMdeBeleg(key);
                Message.DoMeterUpdate();
            }
            Message.DoMeterRemove();
        }

        private void ResetErrorMdeBelege()
        {
            if (ErrorResetMinutes <= 0) 
                return;

            Message.DoMeterInit(Resources.InfoResetErrorMdeBelege, 1);

            // ClearError receives the GetMitarbeiternummer result for the current user name along
            // with both minute settings.
            MdeBelegeData.ClearError(
                Mandant.MainDevice.RealConnection(),
                Mandant.MainDevice.RealTransaction(),
                Mandant.Id,
                Mandant.GetMitarbeiternummer(Mandant.Benutzer.Name),
                ErrorResetMinutes,
                ErrorResetMinutesWait);

            Message.DoMeterRemove();
        }

        private void ClearGescanntePosMdeBelegeVerarbeitet()
        {
            // Runs on every Execute, even when no Belege were due.
            MdeBelegeData.DeleteGescanntePositionen(
                Mandant.MainDevice.RealConnection(),
                Mandant.MainDevice.RealTransaction(),
                Mandant.Id);
        }

        private void Process(MdeBeleg mdeBeleg, MdeBelegart mdeBelegart)
        {
            if (mdeBeleg.IstVerarbeitet)
                return;

            // The default is true. If the Command mentions SpeichernTrotzWarnung in any casing,
            // the parameter's boolean is inverted, so true gives false. The result goes to
            // GetBuildEngine as autoverarbeiten.
            bool bspeichernTrotzWarnung = true;
            if (mdeBelegart.Command.ToLower().Contains("SpeichernTrotzWarnung".ToLower()))
                bspeichernTrotzWarnung = !Expression.GetParameter(mdeBelegart.Command.ToLower(), "SpeichernTrotzWarnung".ToLower()).ToBoolean();

            // The type parameter must have the "assembly, type" form that BuildEngineFactory
            // expects; otherwise creation throws and is handled below.
            string type = Expression.GetParameter(mdeBelegart.Command, "type");
            try
            {
                // A missing Belegjahr is passed as 0, and the engine is disposed after printing or
                // on failure.
                using (IMdeBuildEngine engine = BuildEngineFactory.GetBuildEngine(type, Mandant, mdeBeleg.Belegjahr ?? 0, mdeBeleg, bspeichernTrotzWarnung))
                {
                    engine.Prepare();
                    engine.Execute();
                    engine.Print();
                }
            }
            catch (Exception ex)
            {
                // Errors from creating or running the engine are recorded on the Beleg, written
                // back and logged. They are not rethrown, so the next Beleg is still processed.
                mdeBeleg.Errors.AddException(ex);

                MdeBelegeData.UpdateError(
                    Mandant.MainDevice.RealConnection(),
                    Mandant.MainDevice.RealTransaction(),
                    mdeBeleg);

                logger.Fatal(ex, "MdeBuilder Unhandled Exception: " + ex.Message);
            }
        }


        public override void Prepare()
        {
        }

        private static readonly Logger logger = LogManager.GetCurrentClassLogger();
    }
}
