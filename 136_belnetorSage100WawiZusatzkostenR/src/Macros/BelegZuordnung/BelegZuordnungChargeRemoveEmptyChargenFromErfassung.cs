/*
 * Removes the empty Charge assignment rows of one entry session after checking that the session
 * exists. The session id comes from "_FilterErfassungsID". An id without a session cancels the
 * macro with a message naming it, and any exception cancels with the exception text. The
 * parameters are returned unchanged.
 */
using belnetor.Sage100.Wawi.Zusatzkosten.DataAccess.BelegZuordnung;
using Renlarex.Core.Data;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.Shared.RealTimeData.Common;
using System;

namespace belnetor.Sage100.Wawi.Zusatzkosten.RealTimeData.Macros.BelegZuordnung
{
    public class BelegZuordnungChargeRemoveEmptyChargenFromErfassung : MacroProcessBase
    {
        #region MacroName
        protected override string Name
        {
            get { return "BelegZuordnungChargeRemoveEmptyChargenFromErfassung"; }
        }
        #endregion

        #region Methods
        #region Execute
        protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            try
            {
                var erfassungsId = Renlarex.Core.Tools.ConversionHelper.ToInt32(parameters.TryGetItem("_FilterErfassungsID")?.Value);
                // The existence check runs before the delete, so an id with no session row is
                // reported as cancelled rather than passed on to the delete.
                var sitzung = BelegZuordnungChargeSitzungData.GetItem(Mandant, erfassungsId);
                if (sitzung == null)
                {
                    cancel = true;
                    cancelMessage = string.Format("Sitzung '{0}' nicht vorhanden.", erfassungsId);
                    return parameters;
                }

                BelegZuordnungChargeData.DeleteEmptyBelegZuordnungChargen(Mandant, erfassungsId);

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
        #endregion

        #region Prepare
        protected override void Prepare()
        {
        }
        #endregion
        #endregion
    }
}
