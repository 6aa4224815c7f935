/*
 * Macro that rebuilds the history by creating a VerpackVerordnungHistorieManager for Mandant and
 * calling Prepare then Execute. Any exception sets cancel and hands back its message, and the
 * input parameters are returned unchanged.
 */
using System;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.Shared.RealTimeData.Common;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Wawi.Basic;

namespace belnetor.Sage100.Wawi.VerpackVerordnung.RealTimeData.Macros
{
	public class HistorieExecute : MacroProcessBase
	{
		protected override string Name => "HistorieExecute";

		protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
		{
			try
			{
				cancel = false;
				cancelMessage = string.Empty;

				var manager = new VerpackVerordnungHistorieManager(Mandant, new Message());
				manager.Prepare();
				manager.Execute();
			}
			catch (Exception ex)
			{
				cancel = true;
				cancelMessage = ex.Message;
			}

			return parameters;
		}

		protected override void Prepare() { }
	}
}
