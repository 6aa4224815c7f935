/*
 * Runs the Absatzplan calculation as a macro. Execute first checks that the four named parameters
 * pPlanID, pPlannummer, pWachstumsfaktor and pDatumBeginn are present and converts each one with
 * ConversionHelper. It then passes them to a new AbsatzplanManager built on the current Mandant.
 * Errors the manager collects become a cancel flag and a message, while a thrown exception sets
 * the same outputs and is rethrown.
 */
using System;
using System.Linq;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.Shared.RealTimeData.Common;
using belnetor.Sage100.Wawi.Disposition.BusinessLogic;

namespace belnetor.Sage100.Wawi.Disposition.RealTimeData.Macros
{
    public class AbsatzplanCalculate : MacroProcessBase
    {
        protected override string Name
        {
            get { return "AbsatzplanCalculate"; }
        }

        protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            try
            {
                cancel = false;
                cancelMessage = string.Empty;

                // Only the presence of each name is checked; a present parameter whose Value is
                // null still reaches the ConversionHelper calls below.
                if (!parameters.Any(p => p.Name == "pPlanID"))
                    throw new ArgumentNullException("PlanID");
                if (!parameters.Any(p => p.Name == "pPlannummer"))
                    throw new ArgumentNullException("pPlannummer");
                if (!parameters.Any(p => p.Name == "pWachstumsfaktor"))
                    throw new ArgumentNullException("Wachstumsfaktor");
                if (!parameters.Any(p => p.Name == "pDatumBeginn"))
                    throw new ArgumentNullException("pDatumBeginn");

                var planId = ConversionHelper.ToInt32(parameters.TryGetItem("pPlanID")?.Value);
                var planNummer = ConversionHelper.ToString(parameters.TryGetItem("pPlannummer")?.Value);
                var wachsumsfaktor = ConversionHelper.ToDecimal(parameters.TryGetItem("pWachstumsfaktor")?.Value, true);
                var datumBeginn = ConversionHelper.ToDateTime(parameters.TryGetItem("pDatumBeginn")?.Value);

                AbsatzplanManager absatzplanManager = new AbsatzplanManager(Mandant);
                absatzplanManager.CalculateAbsatzplan(planId, planNummer, wachsumsfaktor, datumBeginn);

                // Manager errors do not throw: they set cancel and join the error descriptions
                // into cancelMessage, and the unchanged parameters are still returned.
                if (absatzplanManager.Errors.Count > 0)
                {
                    cancel = true;
                    cancelMessage = absatzplanManager.Errors.GetDescriptionSummary();
                }

                return parameters;
            }
            catch (Exception e)
            {
                // Because these are ref parameters, the caller still sees the cancel flag and
                // message even though the exception propagates.
                cancel = true;
                cancelMessage = e.Message;
                throw e;
            }
        }

        /// <summary>
        /// Nothing is prepared; all the work happens in Execute.
        /// </summary>
        protected override void Prepare()
        {
        }
    }
}
