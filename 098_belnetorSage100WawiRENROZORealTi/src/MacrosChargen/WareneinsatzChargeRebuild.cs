/*
 * Calls WareneinsatzChargenData.Rebuild for a single "BelID", forwarding the "RebuildComplete" and
 * "RebuildPpsEntries" flags and returning the parameters unchanged; any exception cancels the
 * macro with its message.
 */
using System;
using System.Collections.Generic;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.Shared.RealTimeData.Common;

using belnetor.RENROZO.Chargen;
using belnetor.Sage100.Integration;
using belnetor.Sage100.Integration.Data;

namespace belnetor.Sage100.Wawi.RENROZO.RealTimeData.MacrosChargen
{
    public class WareneinsatzChargeRebuild : MacroProcessBase
    {
        protected override string Name
        {
            get { return "WareneinsatzChargeRebuild"; }
        }

        protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            try
            {
                cancel = false;
                cancelMessage = string.Empty;
                var rebuildComplete = parameters.TryGetItem("RebuildComplete").Value.ToBoolean();
                var belId = parameters.TryGetItem("BelID").Value.ToInt32();
                var rebuildPpsEntries = parameters.TryGetItem("RebuildPpsEntries").Value.ToBoolean();

                // The rebuild runs on the Mandant's main device connection and its current
                // transaction, so its writes belong to that transaction; the single id is wrapped
                // in a one-element set, and the employee number is looked up from the current
                // Benutzer's name.
                WareneinsatzChargenData.Rebuild(Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(), Mandant.Id, new HashSet<int>() { belId }, rebuildPpsEntries, Mandant.GetMitarbeiternummer(Mandant.Benutzer.Name), rebuildComplete);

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
