/*
 * Wraps VerarbeitenPps as a job: optional settings are copied onto it just before it executes, and
 * any exception is logged and rethrown.
 */
using System;
using belnetor.Sage100.Integration;
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.Wawi.RENROZO.Verarbeitung;
using Renlarex.OfficeLine.Engine;

namespace belnetor.Sage100.Wawi.RENROZO.Jobs
{
	public class VerarbeitenPpsJob : PrepareExecuteProcessBase
	{
		private readonly VerarbeitenPps _verarbeitenPps;
        public string ModeVerarbeitungPps { get; set; }
        public bool? MitUnterbaugruppen { get; set; }

		public VerarbeitenPpsJob(Mandant man)
			: base(man)
		{
			_verarbeitenPps = new VerarbeitenPps(man);
		}

		public override void Execute()
		{
			try
			{
                // "FM" in any case maps to mode 1 and every other non-blank value to mode 2; a
                // blank value keeps the processor's own mode.
                if (!string.IsNullOrWhiteSpace(ModeVerarbeitungPps)) _verarbeitenPps.ModeVerarbeitung = (short)(ModeVerarbeitungPps.ToUpper() == "FM" ? 1 : 2);
                // Only a set value overrides; null leaves the processor's setting unchanged.
                if (MitUnterbaugruppen.HasValue) _verarbeitenPps.MitUnterbaugruppen = MitUnterbaugruppen.GetValueOrDefault();
				_verarbeitenPps.Execute();
			}
			catch (Exception exception)
			{
				TraceLog.LogException(exception);
				throw;
			}
		}

		public override void Prepare()
		{
		}
	}
}
