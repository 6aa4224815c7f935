/*
 * Clears the stored error of each MDE document in the grid selection.
 * AppDesignerHelper.GetMdeBelegKeys turns the "$Me($IndexSelected).RecordKey" parameter into
 * document keys. Each record is loaded with its table mode and stamped with the current user's
 * employee number and time. It is then passed to MdeBelegeData.ClearError on the main device's
 * connection and transaction. Failures become a cancel carrying the exception message.
 */
using belnetor.Mde;
using belnetor.Sage100.Integration;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Wawi.Mde.Helpers;
using Renlarex.Core.Data;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.Shared.RealTimeData.Common;
using System;
using System.Linq;

namespace belnetor.Sage100.Wawi.Mde.RealTimeData.Makros
{
    /// <summary>
    /// gets record from gridview
    /// </summary>
    public class MdeBelegClearFehler : MacroProcessBase
    {
        protected override string Name
        {
            get { return "MdeBelegClearFehler"; }
        }

        protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            try
            {
                // Reset first so a successful run reports no cancel, whatever the caller passed
                // in.
                cancel = false;
                cancelMessage = string.Empty;

                // get items
                if (!parameters.Any(p => p.Name == "$Me($IndexSelected).RecordKey"))
                    throw new ArgumentNullException("$Me($IndexSelected).RecordKey");

                // convert to BelegKey
                // -> generate MdeBelKeys from selection
                var keys = AppDesignerHelper.GetMdeBelegKeys(((DataContainerSet<NamedParameter>)parameters).TryGetItem("$Me($IndexSelected).RecordKey"));

                // update record
                keys.ForEach(k =>
                    {
                        // get Beleg
                        var data = MdeBelegeData.Get(Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(), Mandant.Id, k.SessionID, k.MachineID, k.MdeBelID, k.TableMode);

                        // The stamp is set before ClearError so the record object handed to that
                        // call carries who cleared it and when.
                        data.StatusBearbeiter = Mandant.GetMitarbeiternummer(Mandant.Benutzer.Name);
                        data.StatusDatum = DateTime.Now;

                        // update Record
                        MdeBelegeData.ClearError(Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(), data);
                    });

                return parameters;
            }
            catch (Exception ex)
            {
                // Keys before a failing one were already cleared on the transaction; the rest are
                // skipped.
                cancel = true;
                cancelMessage = ex.Message;
                return parameters;
            }
        }


        /// <summary>
        /// Nothing to prepare; all work happens in Execute.
        /// </summary>
        protected override void Prepare()
        {
        }
    }
}
