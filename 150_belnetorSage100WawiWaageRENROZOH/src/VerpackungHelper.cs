/*
 * For each scale command whose text is "start" in any letter case, loads the production order,
 * gets its batch number, builds the outgoing order data for the scale, saves it, and only then
 * marks the command as imported.
 */
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Pps;
using belnetor.Waage.Core;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Pps.Fertigungsauftrag;
using System.Collections.Generic;
using System.Linq;

namespace belnetor.Sage100.Wawi.Waage.RENROZO.Helper
{
    public static class VerpackungHelper
    {
        public static void GenerateOrderFiles(Mandant mandant, belnetor.Waage.Core.Waage waage, List<WaageCommandItem> waageCommandItems)
        {
            foreach (var item in waageCommandItems.Where(e => e.WaageCommand.ToLower() == "start"))
            {
                // A missing BelId becomes 0, and that 0 is used for loading and saving alike.
                var faBeleg = FertigungsAuftragProvider.Get(mandant, item.BelId.GetValueOrDefault());
                var itemOut = VerpackVHelper.GetOrderOut(mandant, waage, item.BelId.GetValueOrDefault(), ChargenHelper.GetChargennummer(mandant, faBeleg));
                VerpackVHelper.SaveOrdersOut(waage, item.BelId.GetValueOrDefault(), itemOut);
                WaageCommandData.SetImportiertKennzeichen(mandant, item);
            }
        }
    }
}
