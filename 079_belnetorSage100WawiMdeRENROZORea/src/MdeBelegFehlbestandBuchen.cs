/*
 * Books the records named by the RecordKey parameter via FehlbestandHelper.FehlbestandBuchen,
 * writes the returned job ID back as _LagerJobID, and turns collected messages or any exception
 * into a cancel carrying that text.
 */
using belnetor.Sage100.Wawi.Mde.Helpers;
using belnetor.Sage100.Wawi.Mde.RENROZO.Helpers;
using Renlarex.Core.Data;
using Renlarex.Core.Tools;
using Renlarex.Shared.RealTimeData.Common;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using System;
using System.Linq;

namespace belnetor.Sage100.Wawi.Mde.RENROZO.RealTimeData.Makros
{
    public class MdeBelegFehlbestandBuchen
		: MacroProcessBase
	{
		protected override string Name
		{
			get { return "MdeBelegFehlbestandBuchen"; }
		}

        protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            try
            {
                cancel = false;
                cancelMessage = string.Empty;

                if (!parameters.Any(p => p.Name == "RecordKey"))
                    throw new ArgumentNullException("RecordKey");

                var recordKeyParam = parameters.TryGetItem("RecordKey");

                var belegLagerbestandKeys = AppDesignerHelper.GetMdeBelegLagerbestandKeys(recordKeyParam);

                var info = new ApplicationStateInfo();

                // The info collector is filled during this call but read only after the job ID is
                // stored, so _LagerJobID is set even when the run ends cancelled.
                int lagerJobID =  FehlbestandHelper.FehlbestandBuchen(base.Mandant, belegLagerbestandKeys, info);

                parameters.SetParameter("_LagerJobID", lagerJobID);

                if (info.Count > 0)
                    cancelMessage = info.GetDescriptionSummary();

                // Cancel follows the message text, not the count, so entries whose summary is
                // blank leave cancel false.
                cancel = !string.IsNullOrWhiteSpace(cancelMessage);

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
