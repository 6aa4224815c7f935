/*
 * Returns the batch number for a production order document: a non-blank value in the user-defined
 * field named by UserFieldPpsFaCharge2 is returned as is, and otherwise a new batch item is
 * created, its approval status initialised, a number generated, and the item inserted. Every
 * database call uses the tenant's main device connection and transaction.
 */
using belnetor.RENROZO.Chargen;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Pps;
using belnetor.Waage.Core;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Pps.Fertigungsauftrag;
using System.Collections.Generic;

namespace belnetor.Sage100.Wawi.Waage.RENROZO.Helper
{
    public static class ChargenHelper
    {
        private const string UserFieldPpsFaCharge2 = "USER_ChargePalVorlage";

        /// <summary>
        /// Stellt sicher, dass eine Chargennummer vorhanden ist.
        /// </summary>
        public static string GetChargennummer(Mandant mandant, Beleg faBeleg)
        {
            string charge = ConversionHelper.ToString(faBeleg.UserDefinedFields[UserFieldPpsFaCharge2].Value);
            if (!string.IsNullOrWhiteSpace(charge))
                return charge;

            ChargeItem chargeItem = ChargeData.Create(mandant.MainDevice.RealConnection(), mandant.MainDevice.RealTransaction(), mandant.Id, faBeleg.Artikelnummer, faBeleg.AuspraegungsHandle, "", null, null, faBeleg.BelegHandle);
            FreigabeFunctions.InitFreigabeStatus(mandant.MainDevice.RealConnection(), mandant.MainDevice.RealTransaction(), mandant.Id, faBeleg.ArtikelItem(mandant), chargeItem);
            chargeItem.FaBelId = faBeleg.BelegHandle;
            // The order document is written into the item's FaBelId before generation, so the
            // generator receives it. If generation yields null, the method returns null and
            // nothing is inserted.
            ChargeItem ci = ChargeGeneratorsFactory.GenerateCharge(mandant.MainDevice.RealConnection(), mandant.MainDevice.RealTransaction(), faBeleg.ArtikelItem(mandant), chargeItem);
            if (ci == null) return null;
            // The insert is skipped when the item already exists.
            belnetor.Shared.Data.ChargeData.InsertIfNotExists(mandant.MainDevice.RealConnection(), mandant.MainDevice.RealTransaction(), new List<belnetor.Shared.Data.ChargeItem> { ci });
            return ci.Charge;
        }
    }
}
