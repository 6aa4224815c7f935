/*
 * Prints weighing slips not yet marked as printed, under an exclusive named semaphore so runs do
 * not overlap. Execute reads the pending keys once through the client's main connection and
 * transaction. Process then prints each slip and, only on success, marks its protocol as printed.
 * A slip that fails to print gets error 25020 and stays unprinted, so a later run finds it again.
 * Exceptions end the loop.
 */
using System;
using System.Linq;
using belnetor.Waage.Core;
using belnetor.Sage100.Integration;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Wawi.Waage;
using Renlarex.Core.ExecutableProcess;
using Renlarex.Core.MultiUser;
using Renlarex.OfficeLine.Engine;

namespace belnetor.Sage100.Waage.Jobs
{
    public class PrintWiegescheinJob : PrepareExecuteProcessBase 
    {
        public const string SemphoreAutoverarbeiten = "Waage: Wiegeschein(e) drucken";

        public PrintWiegescheinJob(Mandant man) : base(man) {}

        public override void Execute()
        {
            using (Semaphore sep = Mandant.MultiUserServiceMain.AquireSemaphore(SemphoreAutoverarbeiten, SemaphoreLockMode.Exclusive))
            {
                // Semaphore konnte nicht aufgerufen werden
                if (sep.Failed)
                {
                    return;
                }

                // ToList fixes the set before printing starts, so rows marked printed during the
                // loop do not change what is iterated or the meter total.
                var wiegescheinList = WaageProtokollData.GetWiegescheinenichtGedruckt(Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(), Mandant.Id).ToList();

                Message.DoMeterInit(Properties.Resources.InfoProcessingPrintWiegeschein, wiegescheinList.Count);

                foreach (var wiegescheinKey in wiegescheinList)
                {
                    Process(wiegescheinKey);

                    Message.DoMeterUpdate();
                }

                Message.DoMeterRemove();
            }
        }

        private void Process(WiegescheinKey wiegescheinKey)
        {
            try
            {
                if (!WaagePrintFunctions.PrintWiegeschein(Mandant, wiegescheinKey, false))
				{
					Errors.AppendError(25020, $"Wiegeschein für Protokoll {wiegescheinKey.ProtokollId} kann nicht gedruckt werden.");

					return;
				}

                // Reached only after a successful print, using the same connection and transaction
                // as the initial read.
                WaageProtokollData.UpdateGedruckt(Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(), wiegescheinKey.ProtokollId);
            }
            catch (Exception)
            {
                throw;
            }
        }

        public override void Prepare()
        {
            // do nothing
        }
    }
}
