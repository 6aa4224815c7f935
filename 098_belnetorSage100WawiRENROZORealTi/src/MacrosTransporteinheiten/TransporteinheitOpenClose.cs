/*
 * Opens or closes the Transporteinheit records selected in "$Me($IndexSelected).Transporteinheit",
 * depending on "_Close". Each selected value is unquoted and loaded with TransporteinheitData.Get
 * on the main device connection and transaction, then the collected items go to Close or Open in
 * one call.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using belnetor.RENROZO;
using belnetor.Sage100.Integration;
using belnetor.Sage100.Integration.Data;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.Shared.RealTimeData.Common;

namespace belnetor.Sage100.Wawi.RENROZO.RealTimeData.MacrosTransporteinheiten
{
    public class TransporteinheitOpenClose : MacroProcessBase
    {
        protected override string Name
        {
            get { return "TransporteinheitOpenClose"; }
        }

        protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            try
            {
                cancel = false;
                cancelMessage = string.Empty;

                // Both parameters are required; a missing one throws ArgumentNullException, which
                // the catch returns as a cancel with that message.
                if(!parameters.Any( p => p.Name == "$Me($IndexSelected).Transporteinheit" ))
                    throw new ArgumentNullException("$Me($IndexSelected).Transporteinheit");
                if(!parameters.Any(p => p.Name == "_Close"))
                    throw new ArgumentNullException("_Close");

                var close = parameters.TryGetItem("_Close").Value.ToBoolean();
                
                var items = new List<TransporteinheitItem>();

                parameters.TryGetItem("$Me($IndexSelected).Transporteinheit")?.ValueList.ForEach(v =>
                {
                    var item = TransporteinheitData.Get(Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(), Mandant.Id, v.Value.FormatUnQuoted());
                    // Values with no stored record are skipped, and a record already collected
                    // under the same Transporteinheit is not added twice, so selecting one unit
                    // twice yields a single item.
                    if (item != null && !items.Any(f => f.Transporteinheit == item.Transporteinheit))
                        items.Add(item);
                });
                // When no selected value resolves, the empty list is still passed to Close or
                // Open.
                if(close)
                    TransporteinheitData.Close(Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(), items);
                else
                    TransporteinheitData.Open(Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(), items);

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
