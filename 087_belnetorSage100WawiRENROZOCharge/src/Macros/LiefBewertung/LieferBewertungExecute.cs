/*
 * Builds a LiefBewertungKeyItem filter from optional from/to range parameters for suppliers,
 * supplier groups, periods, articles, article groups, batches, expiry dates and creation dates,
 * plus a temp select key and a purchase document ID. It then runs a LiefBewertungManager for the
 * current Mandant with the rating mode taken from the Bewertung parameter. The connection ID is
 * written back into the parameters as _ConnID after the manager's Execute returns. Any exception
 * is logged, cancels the macro and returns its message.
 */
using belnetor.RENROZO;
using belnetor.Sage100.Wawi.RENROZO.Chargen.LiefBewertung;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.Shared.RealTimeData.Common;
using System;
using System.Linq;

namespace belnetor.Sage100.Wawi.RENROZO.Chargen.RealTimeData.Macros.LiefBewertung
{
	/// <summary>
	/// LieferBewertungExecute
	/// </summary>
	public class LieferBewertungExecute : MacroProcessBase
	{
		/// <summary>
		/// Name
		/// </summary>
		protected override string Name => nameof(LieferBewertungExecute);

		/// <summary>
		/// Execute
		/// </summary>
		/// <param name="parameters">parameters</param>
		/// <param name="cancel">cancel</param>
		/// <param name="cancelMessage">cancelMessage</param>
		/// <returns>parameters</returns>
		protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
		{
			// Each filter property follows the same pattern: it stays null unless a parameter with
			// exactly that name exists and holds a usable value. Text values must be non-blank
			// after FormatUnQuoted. PeriodeVon, PeriodeBis and EKBelegBelId must convert to an int
			// greater than zero, so "0" gives null while "5" gives 5. Date values must pass
			// IsValidDate after ToDateTime.
			try
			{
				// The names looked up for the article group bounds are "ArtikelgruppeVon" and
				// "ArtikelgruppeBis", while the properties are ArtikelGruppeVon and
				// ArtikelGruppeBis. The Any check compares names with ==, so the parameter names
				// must match these lookup strings exactly.
				LiefBewertungKeyItem liefBewertungKeyItem = new()
				{
					LieferantVon = parameters.Any(p => p.Name == "LieferantVon") && !string.IsNullOrWhiteSpace(parameters.TryGetItem("LieferantVon").Value?.FormatUnQuoted())
						? parameters.TryGetItem("LieferantVon").Value?.FormatUnQuoted()
						: null,
					LieferantBis = parameters.Any(p => p.Name == "LieferantBis") && !string.IsNullOrWhiteSpace(parameters.TryGetItem("LieferantBis").Value?.FormatUnQuoted())
						? parameters.TryGetItem("LieferantBis").Value?.FormatUnQuoted()
						: null,
					LieferantengruppeVon = parameters.Any(p => p.Name == "LieferantengruppeVon") && !string.IsNullOrWhiteSpace(parameters.TryGetItem("LieferantengruppeVon").Value?.FormatUnQuoted())
						? parameters.TryGetItem("LieferantengruppeVon").Value?.FormatUnQuoted()
						: null,
					LieferantengruppeBis = parameters.Any(p => p.Name == "LieferantengruppeBis") && !string.IsNullOrWhiteSpace(parameters.TryGetItem("LieferantengruppeBis").Value?.FormatUnQuoted())
						? parameters.TryGetItem("LieferantengruppeBis").Value?.FormatUnQuoted()
						: null,
					PeriodeVon = parameters.Any(p => p.Name == "PeriodeVon") && parameters.TryGetItem("PeriodeVon").Value.ToInt32() > 0
						? parameters.TryGetItem("PeriodeVon").Value.ToInt32()
						: null,
					PeriodeBis = parameters.Any(p => p.Name == "PeriodeBis") && parameters.TryGetItem("PeriodeBis").Value.ToInt32() > 0
						? parameters.TryGetItem("PeriodeBis").Value.ToInt32()
						: null,
					ArtikelVon = parameters.Any(p => p.Name == "ArtikelVon") && !string.IsNullOrWhiteSpace(parameters.TryGetItem("ArtikelVon").Value?.FormatUnQuoted())
						? parameters.TryGetItem("ArtikelVon").Value?.FormatUnQuoted()
						: null,
					ArtikelBis = parameters.Any(p => p.Name == "ArtikelBis") && !string.IsNullOrWhiteSpace(parameters.TryGetItem("ArtikelBis").Value?.FormatUnQuoted())
						? parameters.TryGetItem("ArtikelBis").Value?.FormatUnQuoted()
						: null,
					ArtikelGruppeVon = parameters.Any(p => p.Name == "ArtikelgruppeVon") && !string.IsNullOrWhiteSpace(parameters.TryGetItem("ArtikelgruppeVon").Value?.FormatUnQuoted())
						? parameters.TryGetItem("ArtikelgruppeVon").Value?.FormatUnQuoted()
						: null,
					ArtikelGruppeBis = parameters.Any(p => p.Name == "ArtikelgruppeBis") && !string.IsNullOrWhiteSpace(parameters.TryGetItem("ArtikelgruppeBis").Value?.FormatUnQuoted())
						? parameters.TryGetItem("ArtikelgruppeBis").Value?.FormatUnQuoted()
						: null,
					ArtikelgruppeTempSelectKey = parameters.Any(p => p.Name == "ArtikelgruppeTempSelectKey") && !string.IsNullOrWhiteSpace(parameters.TryGetItem("ArtikelgruppeTempSelectKey").Value?.FormatUnQuoted())
						? parameters.TryGetItem("ArtikelgruppeTempSelectKey").Value?.FormatUnQuoted()
						: null,
					ChargeVon = parameters.Any(p => p.Name == "ChargeVon") && !string.IsNullOrWhiteSpace(parameters.TryGetItem("ChargeVon").Value?.FormatUnQuoted())
						? parameters.TryGetItem("ChargeVon").Value?.FormatUnQuoted()
						: null,
					ChargeBis = parameters.Any(p => p.Name == "ChargeBis") && !string.IsNullOrWhiteSpace(parameters.TryGetItem("ChargeBis").Value?.FormatUnQuoted())
						? parameters.TryGetItem("ChargeBis").Value?.FormatUnQuoted()
						: null,
					VerfallsdatumVon = parameters.Any(p => p.Name == "VerfallsdatumVon") && parameters.TryGetItem("VerfallsdatumVon").Value.ToDateTime().IsValidDate()
						? parameters.TryGetItem("VerfallsdatumVon").Value.ToDateTime()
						: null,
					VerfallsdatumBis = parameters.Any(p => p.Name == "VerfallsdatumBis") && parameters.TryGetItem("VerfallsdatumBis").Value.ToDateTime().IsValidDate()
						? parameters.TryGetItem("VerfallsdatumBis").Value.ToDateTime()
						: null,
					ErstelltDatumVon = parameters.Any(p => p.Name == "ErstelltDatumVon") && parameters.TryGetItem("ErstelltDatumVon").Value.ToDateTime().IsValidDate()
						? parameters.TryGetItem("ErstelltDatumVon").Value.ToDateTime()
						: null,
					ErstelltDatumBis = parameters.Any(p => p.Name == "ErstelltDatumBis") && parameters.TryGetItem("ErstelltDatumBis").Value.ToDateTime().IsValidDate()
						? parameters.TryGetItem("ErstelltDatumBis").Value.ToDateTime()
						: null,
					EKBelegBelId = parameters.Any(p => p.Name == "EKBelegBelId") && parameters.TryGetItem("EKBelegBelId").Value.ToInt32() > 0
						? parameters.TryGetItem("EKBelegBelId").Value.ToInt32()
						: null
				};

				// A missing Bewertung parameter or a blank value falls back to "MAX". Otherwise
				// the unquoted text is passed unchanged to the manager.
				string calcMode = parameters.TryGetItem("Bewertung")?.Value?.FormatUnQuoted();
				if(string.IsNullOrWhiteSpace(calcMode))
					calcMode = "MAX";
				// The manager receives the filter only through Execute. A null property therefore
				// means that bound is not set for the run.
				LiefBewertungManager liefBewertungManager = new LiefBewertungManager(Mandant, calcMode);
				liefBewertungManager.Execute(liefBewertungKeyItem);
				// _ConnID is set only on success, because an exception in Execute jumps to the
				// catch block before this line.
				parameters.SetParameter("_ConnID", Mandant.MultiUserServiceMain.ConnectionId);

				return parameters;
			}
			catch (Exception ex)
			{
				cancel = true;
				cancelMessage = ex.Message;
				// This macro logs the exception through TraceLog in addition to reporting it
				// through cancelMessage.
				belnetor.Sage100.Integration.Logging.TraceLog.LogException(ex);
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
