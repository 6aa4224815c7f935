/*
 * Entry asks Integration.Security.LicenseEdit to register the "Etikettierung" licence entry for
 * the given Mandant, collecting any reported problems in an ApplicationStateInfo and logging them.
 */
using System;
using Renlarex.OfficeLine.Engine;
using Logging = belnetor.Sage100.Integration.Logging;

namespace belnetor.Sage100.Wawi.Etikettierung.RealTimeData.DllCalls;
/// <summary>
/// Diese Aufrufklasse dient zur Freigabe von Funktionalitaeten in der Sage 100 Auftragsmanagementloesung.
/// </summary>
internal class ClientCallSecurityLicense : IDllCallExecute
{

    #region IDllCallExecute Members

    /// <summary>
    /// Einsprungsfunktion zur Freigabe von Funktionalitaeten in der Sage 100 Auftragsmanagementloesung
    /// </summary>
    public void Entry(Mandant mandant)
    {
        Logging.TraceLog.LogVerbose("ClientCallSecurityLicense.Entry BEGIN");
        try
        {
            var errorGrappInfo = new Renlarex.OfficeLine.Shared.ApplicationStateInfo();
            Integration.Security.LicenseEdit(mandant, 3, "Etikettierung", 2, true, false,
                errorGrappInfo);
            // Each description is followed by a newline and the joined text is logged as an error;
            // the exception thrown here is caught just below and logged again, so Entry itself
            // never throws to its caller.
            if (errorGrappInfo.Count > 0)
            {
                var message = string.Empty;
                errorGrappInfo.ForEach(p =>
                {
                    message += p.Description + "\n";
                });
                Integration.Logging.TraceLog.LogError(message);
                throw new Exception(message);
            }
        }
        catch (Exception ex)
        {
            Logging.TraceLog.LogException(ex);
        }
    }


    #endregion
}
