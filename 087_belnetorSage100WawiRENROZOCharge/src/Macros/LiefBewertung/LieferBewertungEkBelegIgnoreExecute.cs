/*
 * For each entry in the _BelID parameter's value list, converts the unquoted value to an int and
 * passes it to LiefBewertungData.RefreshBelegIgnoreStatus, together with the current Mandant and
 * the short read from _IgnoreValue. The same ignore value is applied to every ID, and any
 * exception cancels the macro with the exception's message.
 */
using belnetor.Sage100.Wawi.RENROZO.Chargen.LiefBewertung;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.Shared.RealTimeData.Common;
using System;

namespace belnetor.Sage100.Wawi.RENROZO.Chargen.RealTimeData.Macros.LiefBewertung
{
	/// <summary>
	/// LieferBewertungEkBelegIgnoreExecute
	/// </summary>
	public class LieferBewertungEkBelegIgnoreExecute : MacroProcessBase
	{
		/// <summary>
		/// Name
		/// </summary>
		protected override string Name => nameof(LieferBewertungEkBelegIgnoreExecute);

		/// <summary>
		/// Execute
		/// </summary>
		/// <param name="parameters">parameters</param>
		/// <param name="cancel">cancel</param>
		/// <param name="cancelMessage">cancelMessage</param>
		/// <returns>parameters</returns>
		protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
		{
			try
			{
				cancel = false;
				cancelMessage = string.Empty;

				NamedParameter belIds = parameters.TryGetItem("_BelID");
				// _IgnoreValue is read once before the loop, so a missing or unconvertible value
				// fails the whole macro before any document is touched.
				short ignoreValue = ((NamedParameter)parameters.TryGetItem("_IgnoreValue")).Value.ToInt16();

				// When belIds is null, the null-conditional call skips the loop and the macro
				// returns with cancel left false.
				belIds?.ValueList.ForEach(v =>
				{
					int vBelID = v.Value.FormatUnQuoted().ToInt32();
					LiefBewertungData.RefreshBelegIgnoreStatus(Mandant, vBelID, ignoreValue);
				});

				return parameters;
			}
			catch (Exception ex)
			{
				// Calls made for earlier IDs in the loop are not undone here, so a failure
				// part-way leaves those documents already refreshed.
				cancel = true;
				cancelMessage = ex.Message;
				return parameters;
			}

		}

		/// <summary>
		/// Prepare
		/// </summary>
		protected override void Prepare()
		{
		}
	}
}
