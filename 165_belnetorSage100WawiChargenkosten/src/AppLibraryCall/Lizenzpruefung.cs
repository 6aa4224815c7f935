/*
 * Dispatches an app-library call by its FunctionName, and only "LicenseEdit" does anything: it
 * opens license editing for the current Mandant through Security.LicenseEdit with fixed arguments.
 * Execute returns an empty string on success and the exception message on failure. Any other
 * function name falls through the switch and also returns an empty string.
 */
namespace belnetor.Sage100.Wawi.Chargenkosten.RealTimeData.AppLibraryCall
{
    using System;

    using Renlarex.OfficeLine.Shared;
    using Renlarex.OfficeLine.Shared.RealTimeData.Common;

using Renlarex.OfficeLine.Engine;


using Renlarex.Shared.RealTimeData;
    using System.Runtime;
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.Integration;

using belnetor.Sage100.Wawi.Chargenkosten.Configuration;

public class Lizenzpruefung : AppLibraryExecuteBase
    {
 

  

        protected override string Execute()
        {

            TraceLog.LogVerbose("AppLibrarySecurity.Execute BEGIN");
            
        try
            {

                switch (FunctionName)
                {
                    case "LicenseEdit":
                        // LicenseEdit catches everything raised inside its try block, so those
                        // failures are only logged and Execute still returns an empty string.
                        this.LicenseEdit(this.Mandant);
                        break;
                 
                }


                return String.Empty;
            }
            catch (Exception e)
            {
                return e.Message;
            }
        }

        private void LicenseEdit(Mandant mandant)
        {
            TraceLog.LogVerbose("AppLibraryCallSecurity.SecurityLicenseEdit BEGIN");

            try
            {
                ApplicationStateInfo errors = new ApplicationStateInfo();
                Security.LicenseEdit(mandant, (short)68, "Chargenkosten", (short)4, false, false, errors);

                // Security.LicenseEdit reports problems through the errors collection, not by
                // throwing.
                if (errors.Count > 0)
                {
                    string returning = String.Empty;
                    // Each description is followed by a newline. Two entries "A" and "B" give
                    // "A\nB\n".
                    errors.ForEach(p => returning += p.Description + "\n");

                    TraceLog.LogError(returning);
                    throw new Exception(returning);
                }
            }
            catch (Exception e)
            {
                // This catch also takes the exception thrown just above, so the joined message is
                // logged a second time and not passed on.
                TraceLog.LogException(e);
            }
            
        }
    }
}
