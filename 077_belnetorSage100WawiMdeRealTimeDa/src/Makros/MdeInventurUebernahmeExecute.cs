/*
 * Macro that restores the permanent inventory through InventurManager.ResetInventurPermanent for
 * count lists using MDE inventory method 1. It needs both belnetorMdeInventurZaehllistenIDs and
 * belnetorMdeInventurPermanenteInvClose, and it does nothing when the latter is true. The
 * semicolon-separated IDs are parsed, and each list is loaded from the standard table with the
 * archive as fallback. Only lists whose USER_MDEInventurmethode equals 1 are kept, and each of
 * them is then reset with the _historie flag.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using belnetor.Sage100.Integration.Lager;
using belnetor.Sage100.Integration.Lager.Inventur;
using belnetor.Sage100.Wawi.Mde.Helpers;
using belnetor.Sage100.Wawi.Mde.Inventur;
using InventurManager = belnetor.Sage100.Wawi.Mde.Inventur.InventurManager;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.Shared.RealTimeData.Common;

namespace belnetor.Sage100.Wawi.Mde.RealTimeData.Makros
{
    public class MdeInventurUebernahmeExecute : MacroProcessBase
    {
        protected override string Name => "MdeInventurUebernahmeExecute";

        protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            try
            {
                cancel = false;
                cancelMessage = string.Empty;

                if (!parameters.Any(p => p.Name == "belnetorMdeInventurZaehllistenIDs")) return parameters;
                if (!parameters.Any(p => p.Name == "belnetorMdeInventurPermanenteInvClose")) return parameters;

                bool MDeMethodeAktiv = parameters.TryGetItem("belnetorMdeInventurPermanenteInvClose").Value.ToBoolean();
                if (MDeMethodeAktiv) return parameters;

                bool historie = parameters.TryGetItem("_historie").Value.ToBoolean();

                var zaehllisten = ConversionHelper.ToString(parameters.TryGetItem("belnetorMdeInventurZaehllistenIDs").Value)
                    .Split(';');

                var myZaehllisten = new List<InventurBelegItem>();

                // Blank entries from trailing or doubled separators are skipped, for example
                // "12;;15;" yields only 12 and 15.
                foreach (var zaehlliste in zaehllisten.Where(b => !string.IsNullOrWhiteSpace(b)))
                {
                    int zlNr = zaehlliste.ToInt32();
                    if (zlNr <= 0) continue;

                    // The standard table is tried first, and the archive is queried only when that
                    // returns null, so a list found in neither table is skipped.
                    InventurBelegItem item = InventurBelegData.Get(Mandant, zlNr, InventurTableMode.Standard, true)
                        ?? InventurBelegData.Get(Mandant, zlNr, InventurTableMode.Archiv, true);
                    if (item == null) continue;
                    if (item.UserDefinedFields["USER_MDEInventurmethode"].Value.ToInt16() != 1) continue;
                    myZaehllisten.Add(item);
                }

                // The query is evaluated lazily, once by Any and again by the loop below.
                var aktiveMdeZaehllisten = myZaehllisten.Where(
                    b => b.UserDefinedFields["USER_MDEInventurmethode"].Value.ToInt16() == 1);

                if (!aktiveMdeZaehllisten.Any()) return parameters;

                foreach (var item in aktiveMdeZaehllisten)
                {
                    // permanente Inventur wieder herstellen, Bestände auf 0 setzen
                    var invMgr = new InventurManager(Mandant, item, InventurTableMode.Standard);
                    // The manager is built for the standard table even when the list was loaded
                    // from the archive, and _historie is passed on as read from the parameters.
                    invMgr.ResetInventurPermanent(historie);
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
