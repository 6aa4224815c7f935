/*
 * Updates the FA document assignments of an existing Pps entry session. The id from
 * "_FilterErfassungsID" is checked against the stored sessions, and unknown ids cancel with a
 * message. Otherwise the helper performs the update and the macro reports success. Exceptions from
 * either step cancel the macro with their message.
 */
using belnetor.Sage100.Wawi.Zusatzkosten.DataAccess.BelegZuordnung;
using belnetor.Sage100.Wawi.Zusatzkosten.Helper.BelegZuordnung;
using Renlarex.Core.Data;
using Renlarex.OfficeLine.ControlCenter.Shared;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.Shared.RealTimeData.Common;
using System;

namespace belnetor.Sage100.Wawi.Zusatzkosten.RealTimeData.Macros.BelegZuordnung
{
    public class BelegZuordnungPpsUpdateFaBelegeToErfassung : MacroProcessBase
    {
        #region MacroName
        protected override string Name
        {
            get { return "BelegZuordnungPpsUpdateFaBelegeToErfassung"; }
        }
        #endregion

        #region Methods
        #region Execute
        protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            try
            {
                var info = OfficeLineConnectionInfo.GetConnectionInfo(Context);
                var benutzer = info.CurrentUser;

                var erfassungsId = Renlarex.Core.Tools.ConversionHelper.ToInt32(parameters.TryGetItem("_FilterErfassungsID")?.Value);
                // Checking first means the helper is only called for a session that exists, and a
                // bad id is reported by its number.
                var sitzung = BelegZuordnungPpsSitzungData.GetItem(Mandant, erfassungsId);
                if (sitzung == null)
                {
                    cancel = true;
                    cancelMessage = string.Format("Sitzung '{0}' nicht vorhanden.", erfassungsId);
                    return parameters;
                }

                // Unlike the insert macro, this one deletes no empty rows and reads no filters;
                // the update works on the session id alone.
                BelegZuordnungPpsHelper.UpdateBelegZuordnungFaBelege(Mandant, erfassungsId);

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
