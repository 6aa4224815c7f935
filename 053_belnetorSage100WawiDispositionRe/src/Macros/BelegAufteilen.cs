/*
 * Macro that checks whether the abaDisArtikelStatistikBenutzer record named by the _RecordId
 * parameter can still be loaded, cancelling with a request to refresh the list when it cannot; the
 * parameters go back unchanged either way.
 */
using System;
using System.Linq;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.Shared.RealTimeData.Common;
using belnetor.Sage100.Wawi.Disposition;
using belnetor.Sage100.Wawi.Disposition.RealTimeData.MakroHelper;
using belnetor.Sage100.Integration;
using belnetor.Sage100.Integration.Data;
using belnetor.Disposition;

namespace belnetor.Sage100.Wawi.Disposition.RealTimeData.Macros
{
    class BelegAufteilen : MacroProcessBase
    {
        protected override string Name => "BelegAufteilen";

        protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            // A missing _RecordId is thrown as an exception rather than turned into a cancel,
            // since Execute has no catch block to catch it.
            if (parameters.Any(p => p.Name == "_RecordId") == false)
                throw new System.ArgumentNullException("RecordId");

            var iRecordId = parameters.TryGetItem("_RecordId").Value.ToInt32();
            var item = DisArtikelStatistikBenutzerData.Get(Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(), iRecordId);
            if (item == null)
            {
                // Cancel is only ever set here; when the record exists it keeps whatever value the
                // caller passed in.
                cancel = true;
                cancelMessage = "Es konnte kein Dispositionseintrag gefunden werden. Aktualisieren Sie die Dispositionsliste.";
            }

            return parameters;
        }

        protected override void Prepare()
        {
        }
    }
}
