/*
 * This macro hands production orders over to financial accounting for one booking period. It reads
 * the period, a BelID range and an actual-end-date range from the parameters, and refuses a locked
 * period with OfficeLineException 25020. It then fetches the matching order IDs through
 * FaBelegeData and runs a fresh PelriroBuchungsEngine for each one. Errors from every engine are
 * gathered into one shared ApplicationStateInfo. If any were gathered, the macro is cancelled with
 * them joined by newlines. A thrown exception is logged and cancels the macro with its message.
 */
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.Wawi.Chargenkosten.Configuration;
using belnetor.Sage100.Wawi.Chargenkosten.DataAccess;
using belnetor.Sage100.Wawi.Chargenkosten.Logic;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.Shared.RealTimeData.Common;
using System;
using System.Collections.Generic;
using System.Linq;

namespace belnetor.Sage100.Wawi.Chargenkosten.RealTimeData.Macros
{
    using Renlarex.Core.Tools;

    public class FibuUebergabe : MacroProcessBase
    {
        protected override string Name
        {
            get
            {
                return "FibuUebergabe";
            }
        }

        protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            try
            {
                ApplicationStateInfo errors = new ApplicationStateInfo();
                var buchungsperiode = ConversionHelper.ToInt32(parameters.TryGetItem("Buchungsperiode")?.Value);
                var belIdVon = ConversionHelper.ToInt32(parameters.TryGetItem("BelIDVon")?.Value);
                var belIdBis = ConversionHelper.ToInt32(parameters.TryGetItem("BelIDBis")?.Value);
                var istEndterminVon = ConversionHelper.ToDateTime(parameters.TryGetItem("IstEndterminVon")?.Value);
                var istEndterminBis = ConversionHelper.ToDateTime(parameters.TryGetItem("IstEndterminBis")?.Value);

                ProcessBuchungen(buchungsperiode, belIdVon, belIdBis, istEndterminVon, istEndterminBis, errors);
                // Engine errors do not stop the loop. Every order is processed first, and the
                // collected errors are reported together afterwards.
                if (errors.Any())
                {
                    cancel = true;
                    cancelMessage = string.Join(Environment.NewLine, errors);
                    return parameters;
                }
                cancel = false;
                cancelMessage = string.Empty;

                return parameters;
            }
            catch (Exception e)
            {
                TraceLog.LogException(e);

                cancel = true;
                cancelMessage = e.Message;

                return parameters;
            }
        }

        private void ProcessBuchungen(int buchungsperiode, int belIdVon, int belIdBis, DateTime istEndterminVon, DateTime istEndterminBis, ApplicationStateInfo errors)
        {
            try
            {
                // The lock check runs before any orders are loaded, so a locked period transfers
                // nothing.
                if (Mandant.PeriodenManager.Perioden.IsPeriodeLocked(buchungsperiode))
                    throw new OfficeLineException(25020, $"Buchungsperiode {buchungsperiode} gesperrt.");

                // If this returns no IDs, the loop does nothing and the macro ends as a success.
                var faBelIds = FaBelegeData.GetFaBelegePelriroUebergabe(Mandant, belIdVon, belIdBis, istEndterminVon, istEndterminBis);

                // The flag is true only for the first order processed. With IDs 10, 11 and 12,
                // order 10 gets true and orders 11 and 12 get false.
                bool pelriroMitVorkalkulation = true;

                foreach (var faBelId in faBelIds)
                {
                    // Each order gets its own engine, so the Errors checked below belong to that
                    // order alone.
                    var pelriroBuchungsEngine = new PelriroBuchungsEngine(Mandant, buchungsperiode, Context.ApplicationDate);

                    int exprotedId;
                    pelriroBuchungsEngine.ExecuteFibuUerbergabe(faBelId, pelriroMitVorkalkulation, true, out exprotedId);

                    if (pelriroBuchungsEngine.Errors.Any())
                        pelriroBuchungsEngine.Errors.CopyTo(errors);

                    // The flag is cleared after the first order whether or not that order produced
                    // errors.
                    pelriroMitVorkalkulation = false;
                }
            }
            catch (Exception e)
            {
                // The exception is logged here and then rethrown, so Execute logs it again and
                // sets cancel with its message.
                TraceLog.LogException(e);
                throw;
            }
        }

        protected override void Prepare()
        {
            
        }

    }
}
