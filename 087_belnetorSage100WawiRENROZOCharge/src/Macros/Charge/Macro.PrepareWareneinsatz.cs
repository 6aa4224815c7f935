/*
 * Determines the Wareneinsatz for one article, charge and Auspraegung and passes the resulting
 * incoming and outgoing job ids on. It reads the key values from the parent parameters and settles
 * on job ids from the macro's own _JobIdIn/_JobIdOut, falling back to the parent's
 * JobIdIn/JobIdOut. It then calls ChargenManager.GetWareneinsatz, which may update both ids by
 * reference. Manager errors cancel the macro, other entries come back as _Warnungen, and the final
 * ids are returned under the same _JobIdIn/_JobIdOut names it reads.
 */
using Renlarex.Core.Data;
using belnetor.Sage100.Wawi.RENROZO.Chargen;
using belnetor.Sage100.Wawi.RENROZO.Chargen.Entities;
using belnetor.Sage100.Wawi.RENROZO.Chargen.RealTimeData;
using belnetor.Sage100.Wawi.RENROZO.Chargen.RealTimeData.DataContainers.Charge;
using belnetor.Sage100.Wawi.RENROZO.Chargen.RealTimeData.Helper;
using belnetor.Sage100.Wawi.RENROZO.Chargen.RealTimeData.Macros.Charge;
using Renlarex.Core.Tools;
using Renlarex.Core.Transform;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.Shared.RealTimeData.Common;
using Renlarex.Shared.RealTimeData.Common.Enumerations;
using System;
using System.ComponentModel.DataAnnotations;
using System.Data.Common;
using System.Linq;

namespace belnetor.Sage100.Wawi.RENROZO.Chargen.RealTimeData.Macros.Charge
{
    public class PrepareWareneinsatz : MacroProcessBase
    {
        protected override string Name => "PrepareWareneinsatz";

        protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            TraceLog.Logger.Information($"MacroProcess.Execute '{this.Name}'");

            NamedParameters retParameters = new NamedParameters();
            try
            {
                cancel = false;
                cancelMessage = string.Empty;

               

                // Article and charge are read unquoted; a missing parameter leaves them null, and
                // they reach the manager that way.
                string artikelnummer = parameters.TryGetItem("$Parent.Artikel")?.Value.FormatUnQuoted();
                string charge = parameters.TryGetItem("$Parent.Charge")?.Value.FormatUnQuoted();
                string auspraegung = parameters.TryGetItem("$Parent.AuspraegungID")?.Value.ToString();
                int auspraegungId = 0;
                // A blank or missing AuspraegungID gives 0.
                if (!string.IsNullOrWhiteSpace(auspraegung)) auspraegungId = auspraegung.ToInt32();

                int? wareneinsatzIN = null;
                // The auspraegung variable is reused as scratch text for the parent job ids, and a
                // blank or missing value leaves the nullable id null.
                auspraegung = parameters.TryGetItem("$Parent.JobIdIn")?.Value.ToString();
                if (!string.IsNullOrWhiteSpace(auspraegung))  wareneinsatzIN = auspraegung.ToInt32();

                int? wareneinsatzOUT = null;
                auspraegung = parameters.TryGetItem("$Parent.JobIdOut")?.Value.ToString();
                if (!string.IsNullOrWhiteSpace(auspraegung)) wareneinsatzOUT = auspraegung.ToInt32();

                // A missing _JobIdIn or _JobIdOut parameter counts as 0.
                int wareneinsatzInAll = parameters.TryGetItem("_JobIdIn")?.Value.ToInt32() ?? 0;
                int wareneinsatzOutAll = parameters.TryGetItem("_JobIdOut")?.Value.ToInt32() ?? 0;


                // Parent ids serve only as a fallback and replace the macro's own id only when
                // that id is 0 or less. For example, _JobIdIn 0 with $Parent.JobIdIn "42" gives
                // 42, while _JobIdIn 7 stays 7 whatever the parent holds.
                if (wareneinsatzIN.GetValueOrDefault() > 0 && wareneinsatzInAll <= 0) wareneinsatzInAll = wareneinsatzIN.GetValueOrDefault();
                    
                if (wareneinsatzOUT.GetValueOrDefault() > 0 && wareneinsatzOutAll <= 0) wareneinsatzOutAll = wareneinsatzOUT.GetValueOrDefault();



                var errors = new ApplicationStateInfo();
                using (var manager = new ChargenManager(this.Mandant, this.Context))
                {
                    // The ids go in by reference, so the values the manager writes back are the
                    // ones returned below; the returned record itself is not used.
                    var res = manager.GetWareneinsatz(artikelnummer, auspraegungId, charge,
                                                              ref wareneinsatzInAll, ref wareneinsatzOutAll, true);
                    // Errors are copied out before the manager is disposed at the end of the using
                    // block.
                    manager.Errors.CopyTo(errors);
                }

                // Any error cancels the macro and returns without job ids.
                if (errors.NumberOfErrors > 0)
                {
                    var errorsTmp = new ApplicationStateInfo();
                    errors.Errors.ForEach(p => errorsTmp.Add(p));
                    string txt = $"Wareneinsatz ermitteln: {errorsTmp.GetDescriptionSummary()}";
                    errorsTmp.Clear();
                    TraceLog.Logger.Error(txt);
                    cancel = true;
                    cancelMessage = txt;
                    return retParameters;
                }
               
                if (errors.Any())
                {
                    // Warnungen gefunden
                    string txt = $"Wareneinsatz ermitteln: {errors.GetDescriptionSummary()}";
                    TraceLog.Logger.Warning(txt);
                    NamedParameter Warnungen = new NamedParameter("_Warnungen", txt, Renlarex.Shared.RealTimeData.Common.Enumerations.DataTypeSimple.String);
                    retParameters.Add(Warnungen);
                }

               
                // The output names match the inputs read above, so passing the results into a
                // later run lets that run reuse these ids.
                var jobIdIn = new NamedParameter("_JobIdIn", ConversionHelper.ToString(wareneinsatzInAll, true), Renlarex.Shared.RealTimeData.Common.Enumerations.DataTypeSimple.Int);
                retParameters.Add(jobIdIn);

                var jobIdOut = new NamedParameter("_JobIdOut", ConversionHelper.ToString(wareneinsatzOutAll, true), Renlarex.Shared.RealTimeData.Common.Enumerations.DataTypeSimple.Int);
                retParameters.Add(jobIdOut);

               
            }
            catch (Exception ex)
            {
                // An exception cancels the macro with its message, and the returned set may be
                // empty or only partly filled.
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
