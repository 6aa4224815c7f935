/*
 * Reports the incoming and outgoing Wareneinsatz job ids as output parameters. It asks
 * WareneinsatzData for both ids, then returns _Warnungen together with _WareneinsatzInJobId and
 * _WareneinsatzOutJobId. A non-empty error message cancels and returns only _Warnungen. An
 * exception is logged twice, once briefly with the macro name and once with its stack trace,
 * before the macro cancels.
 */
using belnetor.Sage100.Wawi.RENROZO.Chargen.RealTimeData.Helper;
using belnetor.Sage100.Wawi.RENROZO.Chargen.Wareneinsatz;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.Shared.RealTimeData.Common;
using System;

namespace belnetor.Sage100.Wawi.RENROZO.Chargen.RealTimeData.Macros.Charge
{
    public class GetWareneinsatzJobId : MacroProcessBase
    {
        protected override string Name => "GetWareneinsatzJobId";
     
        protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            try
            {
                // OfficeLine-Verbindungsinfo aus Kontext holen
                var connInfo = Renlarex.OfficeLine.ControlCenter.Shared.OfficeLineConnectionInfo.GetConnectionInfo(this.Context);

                string Warnungen = string.Empty;
                string errorMessage = string.Empty;

                // Default: Ergebniswerte
                int wareneinsatzIn = 0;
                int wareneinsatzOut = 0;



                // WareneinsatzIn (JobId) ermitteln
                Wareneinsatz.WareneinsatzData.GetWareneinsatzJobIdInOut(out wareneinsatzIn, out wareneinsatzOut);

           

                // Rueckgabe vorbereiten
                NamedParameters retParameters = new NamedParameters();
                if (!string.IsNullOrWhiteSpace(errorMessage))
                {
                    retParameters.Add(new NamedParameter("_Warnungen",
                                                   Warnungen,
                                                   Renlarex.Shared.RealTimeData.Common.Enumerations.DataTypeSimple.String));
                    cancel = true;
                    cancelMessage = errorMessage;
                    return retParameters;
                }
                else
                {
                    retParameters.Add(new NamedParameter("_Warnungen",
                                                   Warnungen,
                                                   Renlarex.Shared.RealTimeData.Common.Enumerations.DataTypeSimple.String));
                    // The ids are converted to text but tagged with the Int data type.
                    retParameters.Add(new NamedParameter("_WareneinsatzInJobId",
                                                                       wareneinsatzIn.ToString(),
                                                                       Renlarex.Shared.RealTimeData.Common.Enumerations.DataTypeSimple.Int));
                    retParameters.Add(new NamedParameter("_WareneinsatzOutJobId",
                                                                      wareneinsatzOut.ToString(),
                                                                       Renlarex.Shared.RealTimeData.Common.Enumerations.DataTypeSimple.Int));

                    // Cancel is cleared explicitly because it is a ref value the caller may have
                    // preset.
                    cancel = false;
                    cancelMessage = errorMessage;
                }

                return retParameters;
            }
            catch (Exception ex)
            {
                TraceLog.Logger.Error($"Macroprocess '{this.Name}': {ex.Message}");
                TraceLog.LogException(ex);
                cancel = true;
                cancelMessage = ex.Message;
                // On failure the caller's own input parameters are returned instead of a fresh
                // set, so no job id outputs are added.
                return parameters;
            }
        }

        protected override void Prepare()
        {
        }
    }
}
