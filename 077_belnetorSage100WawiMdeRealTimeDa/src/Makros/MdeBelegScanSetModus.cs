/*
 * Sets the scan mode on each MDE document in the grid selection. The "_ScanModus" value is read as
 * a 16-bit number and cast to MdeBelegScanMode. Each selected record is loaded, given that mode,
 * and stamped with the current user's employee number and the current time. It is then saved with
 * MdeBelegeData.UpdateScanModus on the main device's connection and transaction. Any exception
 * cancels with its message and returns the parameters unchanged.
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
    public class MdeBelegScanSetModus : MacroProcessBase
    {
        protected override string Name
        {
            get { return "MdeBelegScanSetModus"; }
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
                if (!parameters.Any(p => p.Name == "_ScanModus"))
                    throw new ArgumentNullException("_ScanModus");
                // Both parameters are required up front, so a missing one cancels before any
                // record is touched.
                if (!parameters.Any(p => p.Name == "$Me($IndexSelected).RecordKey"))
                    throw new ArgumentNullException("$Me($IndexSelected).RecordKey");

                // convert to BelegKey
                // -> generate MdeBelKeys from selection
                var keys = AppDesignerHelper.GetMdeBelegKeys(((DataContainerSet<NamedParameter>)parameters).TryGetItem("$Me($IndexSelected).RecordKey"));

                // update record
                keys.ForEach(k =>
                    {
                        // get Beleg
                        var modus = (MdeBelegScanMode)((DataContainerSet<NamedParameter>)parameters).TryGetItem("_ScanModus").Value.ToInt16();
                        // The mode is read and converted again for every key, so an unconvertible
                        // value fails on the first key before anything is saved.
                        var data = MdeBelegeData.Get(Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(), Mandant.Id, k.SessionID, k.MachineID, k.MdeBelID);
                        // An enum cast does not check that the number is a defined
                        // MdeBelegScanMode member, so any short value is stored as is.
                        data.ScanModus = modus;

                        data.StatusBearbeiter = Mandant.GetMitarbeiternummer(Mandant.Benutzer.Name);
                        data.StatusDatum = DateTime.Now;

                        // update Record
                        MdeBelegeData.UpdateScanModus(Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(), data);
                    });

                return parameters;
            }
            catch (Exception ex)
            {
                // Records saved before the failing key stay updated on the transaction; the rest
                // are skipped.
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
