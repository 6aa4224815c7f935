/*
 * Maps the _Methode parameter to trigger operations on MutationManager for the current Mandant.
 * The cancel flag and message are passed by reference, so MutationManager can report failure
 * straight to the caller. The parameter collection is returned unchanged. An exception from any
 * step sets cancel and supplies its message instead.
 */
using System;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Allgemein;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.Shared.RealTimeData.Common;

namespace belnetor.Sage100.Wawi.Mutation.RealTimeData.MacroProcesses
{
    public class MacroProcessGrundlagenTabellen : MacroProcessBase
    {
        protected override string Name => "MacroProcessGrundlagenTabellen";

        protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            try
            {
                cancel = false;
                cancelMessage = string.Empty;

                var methode = ConversionHelper.ToString(parameters.TryGetItem("_Methode").Value);

                var appInfo = new ApplicationStateInfo();

                // A method value that matches no case does nothing and leaves cancel false.
                switch (methode)
                {
                    // ActivateAll and CreateTrigger make the same call. Both pass true with an
                    // empty table name, whereas the per-table branch below passes false together
                    // with a table name.
                    case "ActivateAll":                        
                        MutationManager.CreateTrigger(this.Mandant, true, string.Empty, true, ref cancel, ref cancelMessage);
                        break;
                    case "DeactivateAll":                        
                        MutationManager.DeactivateTrigger(this.Mandant, true, string.Empty, true, ref cancel, ref cancelMessage);
                        break;
                    case "CreateTrigger":
                        MutationManager.CreateTrigger(this.Mandant, true, string.Empty, true, ref cancel, ref cancelMessage);
                        break;
                    case "DeleteTrigger":
                        // DeleteTrigger needs a _Tabelle parameter naming the table whose trigger
                        // is removed.
                        var tabelle = ConversionHelper.ToString(parameters.TryGetItem("_Tabelle").Value);
                        MutationManager.DeleteTrigger(this.Mandant, tabelle, ref cancel, ref cancelMessage);
                        break;
                    // Acts on a single table: _Aktiv true creates its trigger, and false
                    // deactivates it. For example, _Tabelle X with _Aktiv false calls
                    // DeactivateTrigger(Mandant, false, X, false).
                    case "AktivAfterUpdate":
                        var tabelleName = ConversionHelper.ToString(parameters.TryGetItem("_Tabelle").Value);
                        var aktiv = ConversionHelper.ToBoolean(parameters.TryGetItem("_Aktiv").Value);
                        if (aktiv)
                        {
                            MutationManager.CreateTrigger(this.Mandant, false, tabelleName, true, ref cancel, ref cancelMessage);
                        }
                        else
                        {
                            MutationManager.DeactivateTrigger(this.Mandant, false, tabelleName, false, ref cancel, ref cancelMessage);
                        }
                        break;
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

        protected override void Prepare()
        {
        }
    }
}
