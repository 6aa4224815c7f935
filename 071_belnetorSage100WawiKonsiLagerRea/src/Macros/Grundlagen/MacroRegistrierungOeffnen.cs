/*
 * Handles a macro call by dispatching on the "_MethodName" parameter: "Registrierung" runs
 * KonsiLagerFunctions.LizenzEdit for the current Mandant, and any other value throws, including a
 * missing parameter. The outcome goes back through the cancel flag and message. Collected messages
 * or a caught exception set cancel and put their text in the message, while a run with no messages
 * clears both. Prepare only writes a trace entry.
 */
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.Wawi.KonsiLager.Helper;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.Shared.RealTimeData.Common;
using System;
using System.Linq;

namespace belnetor.Sage100.Wawi.KonsiLager.RealTimeData.Macros.Grundlagen
{
    public class MacroRegistrierungOeffnen : MacroProcessBase
    {
        protected override string Name => nameof(MacroRegistrierungOeffnen);

        protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            TraceLog.Logger.Verbose($"MacroProcess.Execute '{Name}'");

            NamedParameters result = new NamedParameters();

            try
            {
                var methodName = parameters.TryGetItem("_MethodName");

                // A missing parameter yields null here and falls to default, whose message then
                // shows an empty method name.
                switch (methodName?.Value)
                {
                    case "Registrierung":
                        {
                            ApplicationStateInfo messages = new ApplicationStateInfo();

                            KonsiLagerFunctions.LizenzEdit(Mandant, messages);

                            if (messages.Any())
                            {
                                // Cancel is set together with the summary, so the caller sees a
                                // cancellation and the still-empty result.
                                cancel = true;
                                cancelMessage = messages.GetDescriptionSummary();

                                return result;
                            }
                        }

                        break;
                    default:
                        TraceLog.Logger.Verbose($"MacroProcess.Execute '{Name}'");
                        // The catch below handles this exception, so the caller gets cancel set
                        // with this text rather than a thrown exception.
                        throw new NotImplementedException($"Die Methode '{methodName?.Value}' ist nicht implementiert.");
                }

                cancel = false;
                cancelMessage = string.Empty;

                return result;
            }
            catch (Exception exception)
            {
                TraceLog.Logger.Error($"MacroProcess.Execute '{Name}'");
                TraceLog.LogException(exception);

                cancel = true; 
                cancelMessage = exception.Message;
                // On failure the incoming parameters are returned, not the empty result object
                // used on the other paths.
                return parameters;
            }
        }

        protected override void Prepare()
        {
            TraceLog.Logger.Verbose($"MacroProcess.Prepare '{Name}'");
        }
    }
}
