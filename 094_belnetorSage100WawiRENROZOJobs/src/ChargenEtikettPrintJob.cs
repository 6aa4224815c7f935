/*
 * Prints batch labels for print jobs not yet printed for the current client and marks each printed
 * job finished. Execute takes an exclusive semaphore and does nothing if it fails. Process then
 * loads the pending items over the main device's connection and transaction, prints those with
 * Kennzeichen C and closes their print jobs. The optional Printer and Report fields override each
 * item's own printer and report.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using belnetor.RENROZO;
using belnetor.Sage100.Integration;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.Wawi.RENROZO.Chargen;
using belnetor.Sage100.Wawi.RENROZO.Jobs.Properties;
using Renlarex.Core.MultiUser;
using Renlarex.OfficeLine.Engine;

namespace belnetor.Sage100.Wawi.RENROZO.Jobs
{
	public class ChargenEtikettPrintJob : PrepareExecuteProcessBase
	{
		public const string SemphoreAutoverarbeiten = "Chargen-Etiketten-Autoverarbeitung";

		public string Report;

		public string Printer;

		public ChargenEtikettPrintJob(Mandant man)
			: base(man)
		{
		}

		public override void Execute()
		{
			using (Semaphore semaphore = Mandant.MultiUserServiceMain.AquireSemaphore(SemphoreAutoverarbeiten, SemaphoreLockMode.Exclusive))
			{
				if (semaphore.Failed)
				{
					return;
				}
				Process();
				semaphore.Dispose();
			}
		}

		private void Process()
		{
			try
			{
				IEnumerable<ChargeSerienNrDruckItem> items = ChargeSerienNrDruckData.GetListNichtGedruckt(base.Mandant.MainDevice.RealConnection(), base.Mandant.MainDevice.RealTransaction(), Mandant.Id);
				// The meter is sized by all pending items, while only items with Kennzeichen C
				// advance it; the finally block removes it in every case.
				base.Message.DoMeterInit(Resources.InfoProcessingProcessPrintChargenEtiketten, items.Count());
				// ToUpper makes the match ignore case, so "c" qualifies too.
				foreach (ChargeSerienNrDruckItem item in items.Where(e => e.Kennzeichen.ToUpper() == "C"))
				{
					if (!string.IsNullOrWhiteSpace(Printer))
					{
						item.Drucker = Printer;
					}
					if (!string.IsNullOrWhiteSpace(Report))
					{
						item.Bericht = Report;
					}
					// Preview is turned off for every item, whatever the item held.
					item.DruckMitVorschau = false;
					ChargePrintFunctions.PrintChargenEtikett(base.Mandant, item);
					ChargeSerienNrDruckData.DruckJobBeenden(base.Mandant.MainDevice.RealConnection(), base.Mandant.MainDevice.RealTransaction(), item.ID);
					base.Message.DoMeterUpdate();
				}
			}
			catch (Exception exception)
			{
				TraceLog.LogException(exception);
				throw;
			}
			finally
			{
				base.Message.DoMeterRemove();
			}
		}

		public override void Prepare()
		{
		}
	}
}
