/*
 * Applies one analysis characteristic, with its print and MDE flags, to several selected articles
 * at once. The Artikel parameter is split into entries of article number and optional matchcode,
 * and AnalysenArtikelHelper.ArtikelAnalyseMerkmale is called once per entry. The input parameters
 * are returned unchanged. An empty selection cancels with a message, and exceptions are logged and
 * rethrown.
 */
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.RTD.Helper;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.Shared.RealTimeData.Common;
using System;
using System.Linq;

namespace belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.RTD.Macros.ArtikelAnalysen
{
	public class SchnellaenderungAnalyseArtikel : MacroProcessBase
	{
		protected override string Name
		{
			get { return "SchnelländerungAnalyseArtikel"; }
		}

		protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
		{
			TraceLog.LogVerbose("MacroProcess.Execute '" + Name + "'");
			try
			{
				var gridParam = ConversionHelper.ToString(parameters.TryGetItem("Artikel").Value);
				if (gridParam.AsNullIfEmptyOrWhiteSpace() != null)
				{
					// als Array nach ::
					var artikelNrMatchCodes = gridParam.Split(';').Select(x => x.Replace("\"", "")).ToList();
					var merkmalIdParam = parameters.TryGetItem("Merkmal")?.Value;
					var mitBelegdruckParam = parameters.TryGetItem("MitBelegdruck")?.Value;
					var mitMdeParam = parameters.TryGetItem("MitMDE")?.Value;

					var mandant = Mandant;
					var artikelParam = parameters.TryGetItem("Artikel")?.Value;


					foreach (var item in artikelNrMatchCodes)
					{
						var teile = item.Split(new[] { "::" }, StringSplitOptions.RemoveEmptyEntries);
						// Entries that are empty after splitting, such as one left by a trailing
						// semicolon, are skipped.
						if (teile.Length == 0)
							continue;
						var artikelNummer = teile[0];
						var artikelMatchCode = teile.Length > 1 ? teile[1] : string.Empty;

						AnalysenArtikelHelper.ArtikelAnalyseMerkmale(mandant, artikelNummer, merkmalIdParam, artikelMatchCode, mitBelegdruckParam, mitMdeParam);
					}

					return parameters;
				}
				else
				{
					cancel = true;
					cancelMessage = "Keine Artikelnummer ausgewählt";
					return parameters;
				}
			}
			catch (Exception ex)
			{
				TraceLog.LogException(ex);
				// Unlike the empty-selection case, a failure is not turned into a cancel; it
				// propagates to the caller after logging.
				throw;
			}
		}

		protected override void Prepare()
		{

		}
	}
}
