/*
 * Macro that resets the charge entries of an assignment session. Execute converts
 * _FilterErfassungsID to the session id and cancels when BelegZuordnungChargeSitzungData finds no
 * such session. Otherwise it calls BelegZuordnungChargeHelper.ResetSitzungErfassungChargen for the
 * Mandant.
 */
using System;
using belnetor.Sage100.Wawi.Zusatzkosten.Helper.BelegZuordnung;
using belnetor.Sage100.Wawi.Zusatzkosten.Entities.BelegZuordnung;
using belnetor.Sage100.Wawi.Zusatzkosten.DataAccess.BelegZuordnung;
using Renlarex.Core.Tools;
using Renlarex.Shared.RealTimeData.Common;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;

namespace belnetor.Sage100.Wawi.Zusatzkosten.RealTimeData.Macros.BelegZuordnung
{
    public class BelegZuordnungChargeResetErfassung : MacroProcessBase
    {
        protected override string Name
        {
            get { return "BelegZuordnungChargeResetErfassung"; }
        }

        protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            try
            {
                var erfassungId = ConversionHelper.ToInt32(parameters.TryGetItem("_FilterErfassungsID")?.Value);

                // Hier wird immer gelesen, damit bei Verbindungswechsel diese Information auch zu Verfügung steht!
                BelegZuordnungChargeSitzungItem o_Data = null;
                // As in the insert macro, a missing session cancels with a message naming the id,
                // and nothing is reset.
                o_Data = BelegZuordnungChargeSitzungData.GetItem(Mandant, erfassungId);
                if (o_Data == null)
                {
                    cancel = true;
                    cancelMessage = string.Format("Sitzung '{0}' nicht vorhanden.", erfassungId);
                    return parameters;
                }

                // Aufruf von BelegZuordnungChargeHelper.ResetSitzungErfassungChargen aus ControlCenter plugin
                BelegZuordnungChargeHelper.ResetSitzungErfassungChargen(Mandant, erfassungId);

                // Success clears cancel and its message. Any exception below becomes a
                // cancellation carrying the exception message, and the parameters are returned as
                // they came in.
                cancel = false;
                cancelMessage = string.Empty;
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
