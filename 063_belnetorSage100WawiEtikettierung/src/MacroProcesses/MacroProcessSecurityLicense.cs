/*
 * Checks the license for the Etikettierung add-on through Security.LicValid. It reports the
 * outcome both as a TRUE or FALSE string in _LicenseValid and through the cancel flag. Messages
 * collected in ApplicationStateInfo during the check take precedence over the returned flag. If
 * any exist, they are joined, logged and thrown, and the local catch turns them into the cancel
 * message without touching _LicenseValid.
 */
using belnetor.Sage100.Integration;
using belnetor.Sage100.Integration.Logging;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.Shared.RealTimeData.Common;
using System;

namespace belnetor.Sage100.Wawi.Etikettierung.RealTimeData.MacroProcesses
{
    // Makro-Ablauf: Check-Sage-Security-License
    public class MacroProcessSecurityLicense : MacroProcessBase
    {
        protected override string Name
        {
            get { return "MacroProcessSecurityLicense"; }
        }

        protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            try
            {
                bool silentValidation = ConversionHelper.ToBoolean(parameters.TryGetItem("_SilentValidation").Value);
                bool licenseValid = ConversionHelper.ToBoolean(parameters.TryGetItem("_LicenseValid").Value);

                ApplicationStateInfo info = new ApplicationStateInfo();

                licenseValid = Security.LicValid(Mandant, 3, "Etikettierung", 2, true, false, true, info);

                if (info.Count > 0)
                {
                    string message = string.Empty;
                    // Each description is followed by a newline, so two entries A and B give
                    // A\nB\n as the message.
                    info.ForEach(p => message += p.Description + "\n");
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
                    // An invalid license with no state messages is the only path that both stores
                    // FALSE and cancels, using a fixed German text.
                    parameters.TryGetItem("_LicenseValid").Value = "FALSE";
                    cancel = true;
                    cancelMessage = "Aktion wurde abgebrochen! Keine gültige Lizenz für das Zusatzmodul Etikettierung vorhanden!";
                }

                return parameters;
            }
            catch (Exception ex)
            {
                cancel = true;
                cancelMessage = ex.Message;
                return parameters;
            }
        }

        protected override void Prepare() { }
    }
}
