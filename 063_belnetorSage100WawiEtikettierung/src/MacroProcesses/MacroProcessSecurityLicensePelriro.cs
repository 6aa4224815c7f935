/*
 * Checks the Mandant's license for the Pelriro Etikettierung add-on through Security.LicValid and
 * reports the outcome in _LicenseValid as "TRUE" or "FALSE". A valid license clears cancel, and an
 * invalid one cancels with a fixed message. Any state messages that LicValid collects in the
 * ApplicationStateInfo are joined, logged as an error and turned into a cancel carrying that text.
 */
using belnetor.Sage100.Integration;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.Shared.RealTimeData.Common;
using System;
using Renlarex.OfficeLine.Shared;
using belnetor.Sage100.Integration.Logging;

namespace belnetor.Sage100.Wawi.Etikettierung.RealTimeData.MacroProcesses
{
    #region Klasse MacroProcessSecurityLicensePelriro
    /// <summary>
    /// Lizenzprüfung Pelriro Etikettierung
    /// </summary>
    public class MacroProcessSecurityLicensePelriro : MacroProcessBase
    {
        #region Protected overrides

        protected override string Name
        {
            get { return "MacroProcessSecurityLicensePelriro"; }
        }

        protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            try
            {
                bool silent = ConversionHelper.ToBoolean(parameters.TryGetItem("_SilentValidation").Value);
                // The incoming value is replaced by the LicValid result, so the caller cannot
                // preset it.
                bool licenseValid = ConversionHelper.ToBoolean(parameters.TryGetItem("_LicenseValid").Value);
                ApplicationStateInfo clientCallState;
                clientCallState = new ApplicationStateInfo();
                licenseValid = Security.LicValid(Mandant, 57, "Pelriro Etikettierung", 2, true, false, true, clientCallState);

                // Any collected state entry counts as a failure, even when LicValid returned true.
                // The thrown exception lands in the catch below, so _LicenseValid keeps its
                // incoming value in that case.
                if (clientCallState.Count > 0)
                {
                    string message = string.Empty;
                    // Each Description is followed by a newline; for example, two entries A and B
                    // give "A\nB\n".
                    clientCallState.ForEach(p => { message = message + p.Description + "\n"; });
                    TraceLog.LogError(message);
                    throw new Exception(message);
                }

                if (licenseValid)
                {
                    parameters.TryGetItem("_LicenseValid").Value = "TRUE";
                    cancel = false;
                    cancelMessage = string.Empty;
                }
                else
                {
                    parameters.TryGetItem("_LicenseValid").Value = "FALSE";
                    cancel = true;
                    cancelMessage = "Aktion wurde abgebrochen! Keine gültige Lizenz für das Zusatzmodul Pelriro Etikettierung vorhanden!";
                }
                return parameters;
            }
            catch (Exception exc)
            {
                // cancelMessage here holds either the joined state text or the message of any
                // other exception.
                cancel = true;
                cancelMessage = exc.Message;
                return parameters;
            }
        }

        protected override void Prepare()
        {
        }
        #endregion
    }
    #endregion
}
