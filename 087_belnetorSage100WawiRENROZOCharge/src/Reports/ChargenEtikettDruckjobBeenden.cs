/*
 * Runs after a report and reads the print job IDs from the rpDruckJobIDVon and rpDruckJobIDBis
 * parameters, each defaulting to 0 when missing or blank. Only when both are positive and equal
 * does it end that print job through ChargeSerienNrDruckData.DruckJobBeenden, using the mandant's
 * main device connection and transaction. It returns false only when an exception is caught and
 * logged.
 */
using belnetor.Sage100.Integration;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Logging;
using Renlarex.OfficeLine.Shared.RealTimeData;
using Renlarex.Shared.RealTimeData.Common;
using Renlarex.Shared.RealTimeData.Core;
using Renlarex.ApplicationServer.OfficeLine;
using Renlarex.Core.Tools;
using belnetor.RENROZO;
using System;
using System.Collections.Generic;

namespace belnetor.Sage100.Wawi.RENROZO.Chargen.RealTimeData.Reports
{
    public class ChargenEtikettDruckjobBeenden : ReportFollowUpProcessBase
    {
        public override bool Execute(ApplicationContext context, Dictionary<string, object> variables, ReportParameters reportParameters, NamedParameters namedParameters)
            {
				try
				{
					var mandant = ServiceContext.Current.Mandant;
					int pDreamwin = 0;
					int pSchleusen = 0;
					var rpDruckJobDreamwin = (NamedParameter)namedParameters.TryGetItem("rpDruckJobIDVon");
					if (!string.IsNullOrWhiteSpace(rpDruckJobDreamwin?.Value))
						pDreamwin = rpDruckJobDreamwin.Value.ToInt32();
					var rpDruckJobSchleusen = (NamedParameter)namedParameters.TryGetItem("rpDruckJobIDBis");
					if (!string.IsNullOrWhiteSpace(rpDruckJobSchleusen?.Value))
						pSchleusen = rpDruckJobSchleusen.Value.ToInt32();


					// With a Von of 7 and a Bis of 7, job 7 is ended. With 7 and 9, or with either
					// value left at 0, nothing is ended but the method still returns true.
					if (pDreamwin > 0 && pSchleusen > 0 && pDreamwin == pSchleusen)
					{
						belnetor.RENROZO.ChargeSerienNrDruckData.DruckJobBeenden(mandant.MainDevice.RealConnection(), mandant.MainDevice.RealTransaction(), pDreamwin);
					}

					return true;
				}
				catch (Exception ex)
				{
					TraceLog.LogException(ex);
					return false;
				}
            }
    }
}
