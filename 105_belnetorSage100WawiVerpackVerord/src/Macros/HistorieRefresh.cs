/*
 * Macro that reads year, months, article number, variant ID and capture type from the
 * underscore-prefixed use-case parameters and turns the year and months into periods. It passes
 * those with the other values to VerpackVerordnungRecalcManager.RestoreRecalcItems. Only if
 * _pHistorieRefreshDirect converts to true does it then run the history manager. An exception at
 * any step sets cancel with its message, and every path returns the parameters unchanged.
 */
using System;
using System.Linq;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.Shared.RealTimeData.Common;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Wawi.Basic;
using belnetor.Sage100.Wawi.VerpackVerordnung.Helper;

namespace belnetor.Sage100.Wawi.VerpackVerordnung.RealTimeData.Macros
{
	/// <summary>
	/// Historie neu aufbauen: Zurückschreiben der gewählten Perioden in den Recalc-Puffer, anschliessend optional Historie-Liste aktualisieren.
	/// </summary>
	public class HistorieRefresh : MacroProcessBase
	{
		/// <summary>
		/// Fallback month list 1 to 12, built once and returned by ParseMonate whenever no valid
		/// month is given.
		/// </summary>
		private static readonly int[] PeriodeAll = Enumerable.Range(1, 12).ToArray();

		protected override string Name => "HistorieRefresh";

		protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
		{
			try
			{
				cancel = false;
				cancelMessage = string.Empty;

				// UseCase-Parameter: pErfassungsart, pBelegjahr, pMonat (z.B. "1" oder "1;2"), pArtikelnummer, pAuspraegungID.
				var erfassungsart = Renlarex.Core.Tools.ConversionHelper.ToInt16(parameters.TryGetItem("_pErfassungsart").Value);
				var geschaeftsjahr = Renlarex.Core.Tools.ConversionHelper.ToInt16(parameters.TryGetItem("_pBelegjahr").Value);
				var artikelnummer = Renlarex.Core.Tools.ConversionHelper.ToString(parameters.TryGetItem("_pArtikelnummer").Value);
				var auspraegungID = Renlarex.Core.Tools.ConversionHelper.ToInt32(parameters.TryGetItem("_pAuspraegungID").Value);
				var resetValuesDirect = Renlarex.Core.Tools.ConversionHelper.ToBoolean(parameters.TryGetItem("_pHistorieRefreshDirect").Value);

				var monate = ParseMonate(parameters.TryGetItem("_pMonat").Value);
				// The parsed month numbers, not the raw parameter string, decide which periods of
				// the year are restored.
				var perioden = PeriodenHelper.GetPerioden(Mandant, geschaeftsjahr, monate);
				// Gewählte Perioden in Recalc-Puffer zurückschreiben
				var recalcManager = new VerpackVerordnungRecalcManager(Mandant);
				recalcManager.RestoreRecalcItems(perioden, artikelnummer, auspraegungID, erfassungsart, geschaeftsjahr);

				// Refresh der Historie-Liste falls gewünscht
				if (!resetValuesDirect)
					return parameters;

				// Reached only when the refresh flag is true, and it uses the same
				// Prepare-then-Execute order as HistorieExecute.
				var histManager = new VerpackVerordnungHistorieManager(Mandant, new Message());
				histManager.Prepare();
				histManager.Execute();
			}
			catch (Exception ex)
			{
				cancel = true;
				cancelMessage = ex.Message;
			}

			return parameters;
		}

		private static int[] ParseMonate(string monatRaw)
		{
			// The null fallback keeps Split from being called on null.
			var s = Renlarex.Core.Tools.StringExtensions.FormatUnQuoted(monatRaw) ?? string.Empty;
			// For example, "3;1;;13;3" splits into 3, 1, 13 and 3, since the empty entry is
			// removed. The range filter drops 13, Distinct drops the second 3, and sorting yields
			// [1, 3].
			var parsed = s
				.Split(new[] { ';' }, StringSplitOptions.RemoveEmptyEntries)
				.Select(x => Renlarex.Core.Tools.ConversionHelper.ToInt32(Renlarex.Core.Tools.StringExtensions.FormatUnQuoted(x)))
				.Where(m => m >= 1 && m <= 12)
				.Distinct()
				.OrderBy(m => m)
				.ToArray();

			// Keine gültigen Monate übergeben -> alle Monate des Jahres
			return parsed.Length == 0 ? PeriodeAll : parsed;
		}

		protected override void Prepare() { }
	}
}
