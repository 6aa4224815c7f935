/*
 * Runs an automatic shift change for one date under an exclusive multi-user semaphore and shows a
 * one-step progress meter. Execute takes the outer lock and calls Process, which takes a second
 * exclusive lock and returns silently if that fails. It then drives a SchichtwechselManager
 * through Prepare, Execute and Print with the configured report. When the shift change asks for a
 * total completion report, a VerarbeitenPpsJob runs before printing. Exceptions are logged and
 * rethrown.
 */
using System;
using belnetor.Sage100.Integration;
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.Wawi.RENROZO.Jobs.Properties;
using Renlarex.Core.MultiUser;
using Renlarex.OfficeLine.Engine;

namespace belnetor.Sage100.Wawi.RENROZO.Jobs
{
	public class AutoSchichtwechselJob : PrepareExecuteProcessBase
	{
		public const string SemphoreAutoverarbeiten = "Schichtwechsel-Autoverarbeitung";
        
		/// <summary>
		/// Report name passed to the manager through SetReport before Prepare, so set it before
		/// calling Execute.
		/// </summary>
		public string Report;

		public DateTime Datum;

		public AutoSchichtwechselJob(Mandant man, DateTime datum)
			: base(man)
		{
			Datum = datum;
		}

		public override void Execute()
		{
			using (Semaphore semaphore = Mandant.MultiUserServiceMain.AquireSemaphore(SemphoreAutoverarbeiten, SemaphoreLockMode.Exclusive))
			{
				base.Message.DoMeterInit(Resources.InfoProcessingProcessAutoSchichtwechsel, 1);
                Process();
				base.Message.DoMeterUpdate();
				semaphore.Dispose();
				base.Message.DoMeterRemove();
			}
		}

		private void Process()
		{
			try
			{
				using (Semaphore semphore = Mandant.MultiUserServiceMain.AquireSemaphore("autom. Schichtwechsel", SemaphoreLockMode.Exclusive))
				{
					if (semphore.Failed)
					{
						return;
					}

					SchichtwechselManager schichtwechselManager = new SchichtwechselManager(Mandant, Datum);
                    schichtwechselManager.SetReport(Report);
					try
					{
						schichtwechselManager.Prepare();
						schichtwechselManager.Execute();
						// Without a following shift item the method returns here, so neither the
						// PPS processing nor Print runs.
						if (schichtwechselManager.SchichtItemNext == null)
						{
							return;
						}

                        // A null MitGesamtfertigmeldung counts as false.
                        if (schichtwechselManager.SchichtwechselItem.MitGesamtfertigmeldung.GetValueOrDefault())
                        {
                            VerarbeitenPpsJob proc = new VerarbeitenPpsJob(Mandant);
                            proc.Execute();
                        }

						schichtwechselManager.Print();
					}
					catch (Exception exception)
					{
						TraceLog.LogException(exception);
						throw;
					}
					semphore.Dispose();
				}
			}
			catch (Exception exception2)
			{
				TraceLog.LogException(exception2);
				throw;
			}
		}

		public override void Prepare()
		{
		}
	}
}
