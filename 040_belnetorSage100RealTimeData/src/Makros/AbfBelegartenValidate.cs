/*
 * Normalizes a comma- or semicolon-separated list of document type codes from "_AbfBelegarten" and
 * optionally appends one from "_AbfBelegartenAdd". It validates the list for the entry kind given
 * in "_Erfassungsart" and writes the validated codes back as one comma-joined string. Missing
 * required parameters, or any other failure, end in cancel with the exception message.
 */
using Renlarex.Shared.RealTimeData.Common;
using Renlarex.Shared.RealTimeData.Common.Enumerations;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.OfficeLine.Wawi.Tools;
using belnetor.Sage100.Integration.Telrirel;
using System.Collections.Generic;
using System.Linq;
using System;
using Renlarex.Core.Tools;

namespace belnetor.Sage100.RealTimeData.Makros
{
    public class AbfBelegartenValidate : MacroProcessBase
	{
		protected override string Name
		{
			get
			{
				return "AbfBelegartenValidate";
			}
		}

		protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
		{
			try
			{
                cancel = false;
                cancelMessage = string.Empty;
                // Both keys are required; the exceptions thrown here are caught below and become
                // the cancel message.
                if (!parameters.Any(p => p.Name == "_AbfBelegarten")) throw new ArgumentNullException("_AbfBelegarten");
                if (!parameters.Any(p => p.Name == "_Erfassungsart")) throw new ArgumentNullException("_Erfassungsart");
                Erfassungsart erfart = (Erfassungsart)ConversionHelper.ToInt32(parameters.TryGetItem("_Erfassungsart").Value);
                // Spaces are removed, ";" is treated as ",", and everything is upper-cased, so "
                // ab; cd" becomes ["AB","CD"]. An empty value yields a single empty entry.
                List<string> belegarten = ConversionHelper.ToString(parameters.TryGetItem("_AbfBelegarten").Value).Replace(" ", "").Replace(";", ",").ToUpper().Split(',').ToList();
                string neuerbelegart = parameters.Any(p => p.Name == "_AbfBelegartenAdd") ? ConversionHelper.ToString(parameters.TryGetItem("_AbfBelegartenAdd").Value) : "";
                // The added code is upper-cased and skipped if already present, so it never
                // duplicates an existing entry.
                if (!string.IsNullOrWhiteSpace(neuerbelegart)) if (!belegarten.Contains(neuerbelegart.ToUpper())) belegarten.Add(neuerbelegart.ToUpper());
                List<string> checkedbelegarten = BelegartenData.ValidateBelegart(Mandant, erfart, belegarten);
                parameters.SetParameter("_AbfBelegarten", string.Join(",", checkedbelegarten));
                return parameters;
            }
			catch (Exception ex)
			{
                cancel = true;
                cancelMessage = ex.Message;
                return parameters;
            }
		}
		protected override void Prepare()
		{
		}
	}
}
