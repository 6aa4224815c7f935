/*
 * Runs KonsiLagerFunctions.LizenzEdit for the current Mandant as an app-library function and
 * returns text for the caller. The result is a summary of collected messages, an exception
 * message, or an empty string when nothing was reported. Exceptions are logged and returned as
 * text instead of propagating.
 */
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.Wawi.KonsiLager.Helper;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Engine;
using System;
using System.Linq;

namespace belnetor.Sage100.Wawi.KonsiLager.RealTimeData.AppLibCall.Grundlagen
{
    public class RegistrierungOeffnen:AppLibraryExecuteBase
    {
        protected override string Execute()
        {
            TraceLog.Logger.Verbose("AppLibrary.Execute FunctionName: '" + FunctionName + "'");

            try
            {
                ApplicationStateInfo messages = new ApplicationStateInfo();

                KonsiLagerFunctions.LizenzEdit(Mandant, messages);

                // Any collected entry makes the summary the result, and only an empty collection
                // reaches the empty-string return.
                if (messages.Any())
                {
                    return messages.GetDescriptionSummary();
                }
            }
            catch (Exception exception)
            {
                TraceLog.LogException(exception);
                return exception.Message;
            }

            return string.Empty;
        }
    }
}
