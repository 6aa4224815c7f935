/*
 * Macro that marks the transfer for permanent inventory closing when any given count list uses MDE
 * inventory method 1. It splits belnetorMdeInventurZaehllistenIDs at semicolons and loads each
 * non-blank ID from the standard table only. It keeps the lists whose USER_MDEInventurmethode is
 * 1. If at least one list is kept, _MdeInvPermanenteInvClose is set to -1 in the returned
 * parameters; otherwise the parameters pass through unchanged.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Lager;
using belnetor.Sage100.Integration.Lager.Inventur;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.Shared.RealTimeData.Common;
using belnetor.Sage100.Wawi.Mde.Inventur;
using belnetor.Mde;
using belnetor.Sage100.Wawi.Mde.Helpers;

namespace belnetor.Sage100.Wawi.Mde.RealTimeData.Makros
{
    public class MdeInventurUebernahmeInitInvPermanent : MacroProcessBase
    {
        protected override string Name => "MdeInventurUebernahmeInitInvPermanent";

        protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            try
            {
                cancel = false;
                cancelMessage = string.Empty;

                if (!parameters.Any(p => p.Name == "belnetorMdeInventurZaehllistenIDs")) return parameters;

                var zaehllistenIDs = ConversionHelper.ToString(parameters.TryGetItem("belnetorMdeInventurZaehllistenIDs").Value)
                    .Split(';');

                var zaehllisten = new List<InventurBelegItem>();

                foreach (var zaehllistenID in zaehllistenIDs.Where(b => !string.IsNullOrWhiteSpace(b)))
                {
                    // Unlike the transfer macro, IDs are not checked for being positive and there
                    // is no archive fallback, so a list missing from the standard table is simply
                    // not counted.
                    InventurBelegItem item = InventurBelegData.Get(Mandant, zaehllistenID.ToInt32(), InventurTableMode.Standard, false);
                    if ((item != null) && (item.UserDefinedFields["USER_MDEInventurmethode"].Value.ToInt16() == 1))
                        zaehllisten.Add(item);
                }

                // Since only method-1 lists are added, this test is true exactly when the list is
                // non-empty; for example, IDs "3;7" with only 7 on method 1 still set the flag.
                if (!zaehllisten.Exists(b => b.UserDefinedFields["USER_MDEInventurmethode"].Value.ToInt16() == 1)) 
                    return parameters;

                // MDE-Inventur Methode ist mindestens bei einer Zählliste aktiv

                parameters.SetParameter("_MdeInvPermanenteInvClose", -1);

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
