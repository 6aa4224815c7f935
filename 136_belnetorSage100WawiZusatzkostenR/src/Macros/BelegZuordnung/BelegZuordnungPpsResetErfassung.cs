/*
 * Resets the FA document assignments of a Pps entry session through the helper once the session
 * has been found. The id is read from "_FilterErfassungsID". A missing session cancels the macro
 * with a message naming the id, and any exception cancels it with the exception text. The incoming
 * parameters are returned unchanged.
 */
using belnetor.Sage100.Wawi.Zusatzkosten.DataAccess.BelegZuordnung;
using belnetor.Sage100.Wawi.Zusatzkosten.Helper.BelegZuordnung;
using Renlarex.Core.Data;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.Shared.RealTimeData.Common;
using System;

namespace belnetor.Sage100.Wawi.Zusatzkosten.RealTimeData.Macros.BelegZuordnung
{
    public class BelegZuordnungPpsResetErfassung : MacroProcessBase
    {
        #region MacroName
        protected override string Name
        {
            get { return "BelegZuordnungPpsResetErfassung"; }
        }
        #endregion

        #region Methods
        #region Execute
        protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            try
            {
                var erfassungsId = Renlarex.Core.Tools.ConversionHelper.ToInt32(parameters.TryGetItem("_FilterErfassungsID")?.Value);
                // An id without a session row stops here; for example, id 42 gives the message
                // "Sitzung '42' nicht vorhanden."
                var sitzung = BelegZuordnungPpsSitzungData.GetItem(Mandant, erfassungsId);
                if (sitzung == null)
                {
                    cancel = true;
                    cancelMessage = string.Format("Sitzung '{0}' nicht vorhanden.", erfassungsId);
                    return parameters;
                }

                // The reset is left entirely to the helper; this macro only validates the id and
                // maps the outcome to cancel and cancelMessage.
                BelegZuordnungPpsHelper.ResetSitzungErfassungFaBelege(Mandant, erfassungsId);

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
