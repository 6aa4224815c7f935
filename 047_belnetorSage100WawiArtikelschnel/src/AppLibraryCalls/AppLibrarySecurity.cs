/*
 * Handles application-library security calls: Execute dispatches on FunctionName, and its only
 * case, SecurityLicenseEdit, runs the license edit for the current Mandant. Execute returns an
 * empty string on success or for any other name, and the message of any exception that escapes.
 */
using System;

using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared.ApplicationLibrary;
using belnetor.Sage100.Integration;
using belnetor.Sage100.Integration.Logging;

namespace belnetor.Sage100.Wawi.Artikelschnellerfassung.RealTimeData.AppLibraryCalls
{
    public class AppLibrarySecurity : AppLibraryExecuteBase
    {
        protected override string Execute()
        {
            try
            {
                switch (this.FunctionName)
                {
                    case "SecurityLicenseEdit":
                        LicenseEdit(this.Mandant);
                        break;
                }

                return string.Empty;
            }
            catch (Exception e)
            {
                return e.Message;
            }
        }

        private void LicenseEdit(Mandant mandant)
        {

            TraceLog.LogVerbose("AppLibrarySecurity.SecurityLicenseEdit BEGIN");

            try
            {
                var infos = new ApplicationStateInfo();
                Security.LicenseEdit(mandant, 12, "Artikelschnellerfassung", 1, true, false, infos);
                // Any entry in infos counts as failure; each description is followed by a newline,
                // then the text is logged and thrown.
                if (infos.Count > 0)
                {
                    string message = string.Empty;
                    infos.ForEach(p => message+= p.Description + "\n");
                    TraceLog.LogError(message);
                    throw new Exception(message);
                }
                
            }
            catch (Exception e)
            {
                // This also catches the exception thrown above, so license problems are only
                // logged and Execute returns an empty string.
                TraceLog.LogException(e);
            }
        }

               
    }
}
