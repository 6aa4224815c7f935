/*
 * Macro that sets the inventory edit flag for the count list given in _zaehllisteID through
 * InventurBelegPositionData. A conversion or data error cancels the macro with its message.
 */
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.Shared.RealTimeData.Common;
using System;
using System.Linq;
using belnetor.Sage100.Integration.Lager.Inventur;

namespace belnetor.Sage100.Wawi.Mde.RealTimeData.Makros
{
    public class MdeInventurSetEditFlag : MacroProcessBase
    {
        protected override string Name => "MdeInventurSetEditFlag";

        protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            try
            {
                cancel = false;
                cancelMessage = string.Empty;

                // A missing _zaehllisteID is not treated as an error, unlike the required keys of
                // the document macros, and the parameters pass through unchanged without
                // cancelling.
                if (!parameters.Any(p => p.Name == "_zaehllisteID")) return parameters;

                int zaehllisteID = parameters.TryGetItem("_zaehllisteID").Value.ToInt32();
                InventurBelegPositionData.SetInventurEditFlag(Mandant, zaehllisteID);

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
