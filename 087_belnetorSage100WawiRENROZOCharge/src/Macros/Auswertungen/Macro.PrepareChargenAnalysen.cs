/*
 * Hands back a job or connection id for the Chargen analyses as the _ConnID output parameter. When
 * the caller supplies a non-blank ConnID, the incoming Wareneinsatz job id is fetched. If no
 * ConnID was given, or that id is 0, the multi-user connection id of the Mandant is used instead.
 * Errors in the collected state cancel the macro with a summary message, other entries become a
 * _Warnungen parameter, and an exception cancels with its message.
 */
using Renlarex.Core.Data;
using belnetor.Sage100.Wawi.RENROZO.Chargen.Properties;
using belnetor.Sage100.Wawi.RENROZO.Chargen.RealTimeData;
using belnetor.Sage100.Wawi.RENROZO.Chargen.RealTimeData.Helper;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.OfficeLine.Wawi.Gutschrift.Types;
using Renlarex.Shared.RealTimeData.Common;
using Renlarex.Shared.RealTimeData.Common.Enumerations;
using System;
using System.Linq;

namespace belnetor.Sage100.Wawi.RENROZO.Chargen.RealTimeData.Macros.Auswertungen
{
    public class PrepareChargenAnalysen : MacroProcessBase
    {
        protected override string Name => "PrepareChargenAnalysen";

        protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            TraceLog.Logger.Information($"MacroProcess.Execute '{this.Name}'");

            NamedParameters retParameters = new NamedParameters();
            try
            {
                cancel = false;
                cancelMessage = string.Empty;

                int jobId = 0;
                // Only whether ConnID is present matters; its value is not used further, and the
                // outgoing job id is discarded.
                string connID = parameters.TryGetItem("ConnID")?.Value.ToString();
                if (!string.IsNullOrWhiteSpace(connID))
                {
                    int wareneinsatzIn, wareneinsatzOut;
                    Wareneinsatz.WareneinsatzData.GetWareneinsatzJobIdInOut(out wareneinsatzIn, out wareneinsatzOut);
                    jobId = wareneinsatzIn;
                }

                var errors = new ApplicationStateInfo();
                // For example, with no ConnID jobId stays 0, so the Mandant connection id becomes
                // the result.
                if (jobId == 0)
                {
                    jobId = Mandant.MultiUserServiceMain.ConnectionId;
                }
                if (errors.NumberOfErrors > 0)
                {
                    var errorsTmp = new ApplicationStateInfo();
                    // Errors are copied into a separate collection before summarising, and the
                    // summary is prefixed with the ActionDatenAufbereiten resource text.
                    errors.Errors.ForEach(p => errorsTmp.Add(p));
                    string action = Resources.ActionDatenAufbereiten;
                    string txt = $"{action}: {errorsTmp.GetDescriptionSummary()}";
                    errorsTmp.Clear();
                    TraceLog.Logger.Error(txt);
                    cancel = true;
                    cancelMessage = txt;
                    return retParameters;
                }
                if (errors.Any())
                {
                    // Warnungen gefunden
                    string action = Resources.ActionDatenAufbereiten;
                    string txt = $"{action}: {errors.GetDescriptionSummary()}";
                    TraceLog.Logger.Warning(txt);
                    NamedParameter Warnungen = new NamedParameter("_Warnungen", txt, Renlarex.Shared.RealTimeData.Common.Enumerations.DataTypeSimple.String);
                    retParameters.Add(Warnungen);
                }
                // _ConnID is added only on paths that do not cancel; the error and exception paths
                // return a set without it.
                retParameters.Add(new NamedParameter("_ConnID", jobId.ToString(), Renlarex.Shared.RealTimeData.Common.Enumerations.DataTypeSimple.Int));
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                cancel = true;
                cancelMessage = ex.Message;
            }
            return retParameters;
        }

        protected override void Prepare()
        {
        }
    }
}
