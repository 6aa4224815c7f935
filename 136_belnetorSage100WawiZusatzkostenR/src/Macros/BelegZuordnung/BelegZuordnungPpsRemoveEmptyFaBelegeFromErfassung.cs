/*
 * Deletes the empty Pps rows of one entry session. The session id is read from
 * "_FilterErfassungsID" and looked up first. A missing session cancels with a message naming the
 * id, and exceptions cancel with their text, while the parameters pass through unchanged.
 */
using belnetor.Sage100.Wawi.Zusatzkosten.DataAccess.BelegZuordnung;
using Renlarex.Core.Data;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.Shared.RealTimeData.Common;
using System;

namespace belnetor.Sage100.Wawi.Zusatzkosten.RealTimeData.Macros.BelegZuordnung
{
    public class BelegZuordnungPpsRemoveEmptyFaBelegeFromErfassung : MacroProcessBase
    {
        #region MacroName
        protected override string Name
        {
            get { return "BelegZuordnungPpsRemoveEmptyFaBelegeFromErfassung"; }
        }
        #endregion

        #region Methods
        #region Execute
        protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            try
            {
                var erfassungsId = Renlarex.Core.Tools.ConversionHelper.ToInt32(parameters.TryGetItem("_FilterErfassungsID")?.Value);
                var sitzung = BelegZuordnungPpsSitzungData.GetItem(Mandant, erfassungsId);
                if (sitzung == null)
                {
                    cancel = true;
                    cancelMessage = string.Format("Sitzung '{0}' nicht vorhanden.", erfassungsId);
                    return parameters;
                }

                // This line is only reached for an existing session, so the delete targets a
                // session that the lookup returned.
                BelegZuordnungPpsData.DeleteEmptyBelegZuordnungPps(Mandant, erfassungsId);

                cancel = false;
                cancelMessage = string.Empty;

                return parameters;
            }
            catch (Exception ex)
            {
                // Errors from the lookup or the delete are turned into a cancel instead of being
                // rethrown.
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
