/*
 * Copies the analysis characteristics of one source article (number plus variant) to target
 * articles chosen by article-number range, article-group range and an optional variant. A missing
 * source number adds error 25020. When there are no errors the targets are counted, and the copy
 * runs only when _Execute is true, so the same macro also serves as a preview. Both counts are
 * returned as _AnzahlArtikel and _AnzahlKopiert. Errors cancel the macro with a summary message,
 * other entries come back as _Warnungen, and exceptions are logged and turned into a cancel.
 */
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.Data;
using belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.RTD.Properties;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.Shared.RealTimeData.Common;
using Renlarex.Shared.RealTimeData.Common.Enumerations;
using System;
using System.Linq;
using Renlarex.Core.Data;

namespace belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.RTD.Macros.ArtikelAnalysen
{
	public class CopyArtikelAnalysenMerkmaleArtikel : MacroProcessBase
	{

		/// <summary>
		/// The name comes from the runtime type, so a derived class reports its own name in the
		/// log.
		/// </summary>
		protected override string Name { get { return this.GetType().Name; } }

		protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
		{
			TraceLog.LogVerbose($"MacroProcess.Execute '{this.Name}'");

			var npRet = new NamedParameters();

			try
			{
				cancel = false;
				cancelMessage = string.Empty;


				#region Notwendige Parameter holen

				string artikelnummer = parameters.TryGetItem("pArtikelnummer")?.Value?.FormatUnQuoted();
				string artikelVariante = ConversionHelper.ToString(parameters.TryGetItem("pAuspraegungID")?.Value);
				// An absent or blank pAuspraegungID becomes 0, so the source variant passed on
				// below is never null.
				int? auspraegungsId = null;
				if (!string.IsNullOrWhiteSpace(artikelVariante))
					auspraegungsId = ConversionHelper.ToInt32(artikelVariante);
				else
					auspraegungsId = 0;

				string artikelnummerZielVon = parameters.TryGetItem("pArtikelnummer_ZielVon")?.Value?.FormatUnQuoted();
				string artikelnummerZielBis = parameters.TryGetItem("pArtikelnummer_ZielBis")?.Value?.FormatUnQuoted();

				string artikelGruppeZielVon = parameters.TryGetItem("pArtikelgruppe_ZielVon")?.Value?.FormatUnQuoted();
				string artikelGruppeZielBis = parameters.TryGetItem("pArtikelgruppe_ZielBis")?.Value?.FormatUnQuoted();

				// The same variable is reused for the target variant, but here a blank value stays
				// null and is passed as null to the data layer.
				artikelVariante = ConversionHelper.ToString(parameters.TryGetItem("pAuspraegungID_ZielVonBis")?.Value);
				int? auspraegungsIdVonBis = null;
				if (!string.IsNullOrWhiteSpace(artikelVariante))
					auspraegungsIdVonBis = ConversionHelper.ToInt32(artikelVariante);


				bool ueberschreiben = ConversionHelper.ToBoolean(parameters.TryGetItem("pUeberschreiben")?.Value?.FormatUnQuoted());
				bool deleteExisting = ConversionHelper.ToBoolean(parameters.TryGetItem("pDeleteExisting")?.Value?.FormatUnQuoted());
				bool modeCopyTo = ConversionHelper.ToBoolean(parameters.TryGetItem("pModeCopyTo")?.Value?.FormatUnQuoted());
				bool execute = ConversionHelper.ToBoolean(parameters.TryGetItem("_Execute")?.Value?.FormatUnQuoted());


				#endregion


				#region Parametervalidierung

				// Collects validation messages; errors decide between cancelling and continuing.
				ApplicationStateInfo asi = new ApplicationStateInfo();
				// Both counts stay 0 when validation fails and are returned that way.
				int anzCopy = 0;
				int anzArtikel = 0;

				if (string.IsNullOrWhiteSpace(artikelnummer))
					asi.AppendError(25020, "Parameter 'pArtikelnummer' nicht angegeben.");


				#endregion


				#region Artikel zählen und kopieren

				if (asi.NumberOfErrors == 0)
				{
					anzArtikel = Data.ArtikelAnalysenMerkmaleData.CopyAnalysenMerkmaleArtikelCount(
																Mandant,
																artikelnummer,
																auspraegungsId ?? 0,
																artikelGruppeZielVon,
																artikelGruppeZielBis,
																artikelnummerZielVon,
																artikelnummerZielBis,
																auspraegungsIdVonBis
																);

					// Without _Execute only the count above runs, so _AnzahlKopiert is returned as
					// 0.
					if (execute == true)
						anzCopy = Data.ArtikelAnalysenMerkmaleData.CopyAnalysenMerkmaleArtikel(
																Mandant,
																artikelnummer,
																auspraegungsId ?? 0,
																artikelGruppeZielVon,
																artikelGruppeZielBis,
																artikelnummerZielVon,
																artikelnummerZielBis,
																auspraegungsIdVonBis,
																deleteExisting,
																modeCopyTo
																);
				}

				#endregion


				#region (npRet) Anzahl Artikel und Anzahl kopiert

				NamedParameter np;

				// The counts are added before the error check, so even a cancelled run returns
				// them.
				np = new NamedParameter("_AnzahlArtikel", ConversionHelper.ToString(anzArtikel, true), DataTypeSimple.Int);
				npRet.Add(np);

				np = new NamedParameter("_AnzahlKopiert", ConversionHelper.ToString(anzCopy, true), DataTypeSimple.Int);
				npRet.Add(np);

				#endregion


				#region (npRet) MacroProcessError Fehler auslesen und ausgeben

				if (asi.NumberOfErrors > 0)
				{
					// The summary is built from a separate collection that holds only the errors,
					// so the other entries in asi do not appear in the cancel message.
					ApplicationStateInfo errorsTmp = new ApplicationStateInfo();
					asi.Errors.ForEach(p => errorsTmp.Add(p));

					string ActionCaption = Properties.Resources.Action_AnalysenmerkmaleKopieren;
					string asiSummary = $"{ActionCaption}: {errorsTmp.GetDescriptionSummary()}";
					errorsTmp.Clear();
					TraceLog.LogError(asiSummary);

					// The caller sees cancel with the summary text, and npRet still carries the
					// counts.
					cancel = true;
					cancelMessage = asiSummary;
					return npRet;
				}
				else if (asi.Any())
				{
					// This is reached only when there are entries but none of them are errors.
					// They are logged as a warning and returned as a dependency parameter instead
					// of cancelling.
					string ActionCaption = Properties.Resources.Action_AnalysenmerkmaleKopieren;
					string asiSummary = $"{ActionCaption}: {asi.GetDescriptionSummary()}";
					TraceLog.LogWarning(asiSummary);


					NamedParameter msgPar = new NamedParameter("_Warnungen", asiSummary, DataTypeSimple.Dependency);
					npRet.Add(msgPar);
				}

				#endregion

				return npRet;
			}
			catch (Exception ex)
			{
				TraceLog.LogException(ex);
				// The exception message becomes the cancel text, and npRet is returned with
				// whatever was added before the failure.
				cancel = true;
				cancelMessage = ex.Message;
				return npRet;
			}
		}

		protected override void Prepare()
		{
		}
	}
}
