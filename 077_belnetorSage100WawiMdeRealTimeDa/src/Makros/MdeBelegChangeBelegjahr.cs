/*
 * Changes the Belegjahr of each MDE document selected in the caller's record key.
 * AppDesignerHelper.GetMdeBelegKeys turns the pRecordKey parameter into document keys. Each record
 * is loaded with its table mode, given the year from pBelegjahr, and stamped with the current
 * user's employee number and the current time. It is then written back with
 * MdeBelegeData.UpdateGeschaeftsjahr on the main device's connection and transaction. Any
 * exception ends the run, sets cancel with the exception text and returns the parameters
 * unchanged.
 */
using belnetor.Mde;
using belnetor.Sage100.Integration;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Wawi.Mde.Helpers;
using Renlarex.Core.Data;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.OfficeLine.Wawi.LagerEngine;
using Renlarex.Shared.RealTimeData.Common;
using System;
using System.Linq;

namespace belnetor.Sage100.Wawi.Mde.RealTimeData.Makros
{
    /// <summary>
    /// gets record from gridview
    /// </summary>
    public class MdeBelegChangeBelegjahr : MacroProcessBase
    {
        protected override string Name
        {
            get { return "MdeBelegChangeBelegjahr"; }
        }

        /// <summary>
        /// Only pRecordKey is checked up front. pBelegjahr is read per key without a presence
        /// check, so any exception from reading or converting it is caught below and becomes a
        /// cancel.
        /// </summary>
        protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            // cancel and cancelMessage are not reset here, so on success they keep whatever the
            // caller passed in; only the catch block writes them.
            try
            {
                // get items
                if (!parameters.Any(p => p.Name == "pRecordKey"))
                    throw new ArgumentNullException("pRecordKey");

                // convert to BelegKey
                // -> generate MdeBelKeys from selection
                var keys = AppDesignerHelper.GetMdeBelegKeys(((DataContainerSet<NamedParameter>)parameters).TryGetItem("pRecordKey"));

                // update record
                keys.ForEach(k =>
                    {
                        // get Beleg
                        var data = MdeBelegeData.Get(Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(), Mandant.Id, k.SessionID, k.MachineID, k.MdeBelID, k.TableMode);
                        // set new Belegjahr
                        data.Belegjahr = ConversionHelper.ToInt16(((DataContainerSet<NamedParameter>)parameters).TryGetItem("pBelegjahr").Value);
                        // update Statusinfo
                        data.StatusBearbeiter = Mandant.GetMitarbeiternummer(Mandant.Benutzer.Name);
                        data.StatusDatum = DateTime.Now;

                        // update Record
                        MdeBelegeData.UpdateGeschaeftsjahr(Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(), data);
                    });

                return parameters;
            }
            catch (Exception ex)
            {
                // A failure on one key stops the loop, so later keys are not updated, while keys
                // handled before it were already sent on the shared transaction.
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
