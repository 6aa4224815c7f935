/*
 * Dispatches a library call by function name to license editing or license checking for the
 * current Mandant and reports the result as a string. Each routine collects problems in an
 * ApplicationStateInfo. Any entry becomes an OfficeLineException with code 25020 that carries the
 * combined description. That exception is logged and rethrown, then caught in Execute, which
 * returns its message.
 */
using Renlarex.OfficeLine.Shared;
using System;
using Renlarex.OfficeLine.Engine;
using belnetor.Sage100.Integration.Logging;

// ReSharper disable once CheckNamespace
namespace belnetor.Sage100.Reservierungen.RealTimeData
{
    public class AppLibraryCallSecurity : AppLibraryExecuteBase
    {
        protected override string Execute()
        {
            try
            {
                // Unknown function names fall through to the empty result, so an empty string
                // means either success or that nothing was handled.
                switch (FunctionName)
                {
                    case "SecurityLicenseEdit":
                        LicenseEdit(Mandant);
                        break;
                    case "abaReservierungenLizenzpruefungVerkauf":
                        Lizenzpruefung(Mandant);
                        break;
                }
                return string.Empty;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                // Callers get the message text instead of an exception; the inner methods have
                // already written the same exception to the trace log once.
                return ex.Message;
            }
        }

        /// <summary>
        /// Lizenzbearbeitung
        /// </summary>
        /// <param name = "mandant"></param >
        private void LicenseEdit(Mandant mandant)
        {
            try
            {
                var state = new ApplicationStateInfo();
                BasicFunctions.LizenzEdit(mandant, state);
                // An empty state means the edit reported no problem; one or more entries abort
                // with their summary.
                if (state.Count > 0)
                {
                    throw new OfficeLineException(25020, state.GetDescriptionSummary());
                }
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Lizenzprüfung
        /// </summary>
        /// <param name="mandant"></param>
        private void Lizenzpruefung(Mandant mandant)
        {
            try
            {
                var state = new ApplicationStateInfo();
                // Called with null and false as its second and third arguments; only the collected
                // state entries decide whether the check fails.
                BasicFunctions.Lizenzpruefung(mandant, null, false, state);
                if (state.Count > 0)
                {
                    throw new OfficeLineException(25020, state.GetDescriptionSummary());
                }
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }
    }
}
