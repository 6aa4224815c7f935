/*
 * Macro that collects the integer values of the BelID parameter, hands them to a
 * VerarbeitungVorbestellbelegeJob for the current Mandant and runs it. Errors gathered by the job
 * become a cancel whose message is their description summary, and exceptions become a cancel with
 * the exception message. The input parameters are returned on every path.
 */
namespace belnetor.Sage100.Wawi.Verfuegbarkeit.RealTimeData.Macros
{
    #region Using directives

    using belnetor.Sage100.Integration;
    using belnetor.Sage100.Wawi.Verfuegbarkeit.Jobs;
    using Renlarex.Core.Tools;
    using Renlarex.OfficeLine.ControlCenter.Shared;
    using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
    using Renlarex.Shared.RealTimeData.Common;
    using System;
    using System.Collections.Generic;

    #endregion

    public class VorbestellbelegTransform : MacroProcessBase
    {
        protected override string Name
        {
            get
            {
                return "VorbestellbelegTransform";
            }
        }

        protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            try
            {
                cancel = false;
                cancelMessage = string.Empty;
                var sourceBelIds = new List<int>();
                var belCol = parameters.TryGetItem("BelID") ??  throw new ArgumentException("BelID");
                // Each value is unquoted and converted to Int32. A value that does not convert
                // throws and cancels before the job is created.
                belCol.ValueList.ForEach((Action<Renlarex.Shared.RealTimeData.Common.NamedParameter>)(v => sourceBelIds.Add(v.Value.FormatUnQuoted().ToInt32())));

                VerarbeitungVorbestellbelegeJob job = new VerarbeitungVorbestellbelegeJob(this.Mandant);
                // The ids must be set before Execute, which works on that list.
                job.SetSourceBelIds(sourceBelIds);
                job.Execute();
                // cancel depends only on the job's error count, so a run with no errors ends with
                // cancel false and the empty message set above.
                if (job.Errors.Count > 0)
                    cancelMessage = job.Errors.GetDescriptionSummary();
                cancel = job.Errors.Count > 0;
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
