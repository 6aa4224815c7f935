/*
 * Guards and runs the disposition data preparation for the current Mandant and user, while GetData
 * passes rows through unchanged and GetTotalLine supplies an empty total row. Prepare first tries
 * a shared semaphore under a fixed usage name keyed by the Mandant id. If that fails, it stores a
 * cancel flag and message in CustomParameters and stops. Otherwise it releases the semaphore,
 * prepares the data and resets the Dispostapel, then, when DispostapelSuche holds a non-blank
 * value, passes its entries on to set Dispostapel quantities. ValidateResult turns the stored
 * cancel parameters into an error on the result and an exception.
 */
using belnetor.Disposition;

using belnetor.Sage100.Integration;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Pps;
using Renlarex.Core.Expressions;
using Renlarex.Core.MultiUser;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Data.Entities.Main;
using Renlarex.OfficeLine.Pps.Fertigungsauftrag;
using Renlarex.OfficeLine.Shared.RealTimeData.BusinessProcesses;
using Renlarex.Shared.RealTimeData.Common;
using Renlarex.Shared.RealTimeData.Common.Enumerations;
using Renlarex.Shared.RealTimeData.Core;
using Renlarex.Shared.RealTimeData.Core.Provider;
using System;
using System.Collections.Generic;
using System.Linq;
using belnetor.Disposition.Dispoverlauf;

namespace belnetor.Sage100.Wawi.Disposition.RealTimeData.BusinessProcess
{
    public class DisArtikelStatistikBenutzer : BusinessProcessBase
    {

        #region Properties

        protected override string Name
        {
            get { return "DisArtikelStatistikBenutzer"; }
        }

        #endregion Properties

        #region Methods

        /// <summary>
        /// Rows go back untouched; the work of this process happens in Prepare through the database
        /// calls it makes.
        /// </summary>
        protected override RowSet GetData(RowSet rows)
        {
            return rows;
        }

        private bool _canceled = false;
        private string _canceledMessage = null;

        protected override Row GetTotalLine(RowSet originalData, RowSet handledData, RowSet totalLineData)
        {
            return new Row();
        }

        protected override void Prepare()
        {
            string usage = "belnetor Disposition - DatenVorbereiten";

            // Failing to get the semaphore in shared mode is treated as preparation already
            // running, as the message set below states.
            Semaphore semaphore = Mandant.MultiUserServiceMain.AquireSemaphore(usage, Mandant.Id.ToString(), SemaphoreLockMode.Shared);
            if (semaphore.Failed)
            {
                _canceled = true;
                _canceledMessage = "Disposition DatenVorbereiten wird ausgeführt.";
                // The cancel flag goes out as custom parameters with the value "-1";
                // ValidateResult reads them by the names "_Canceled" and "_CanceledMessage".
                CustomParameters.Add(new NamedParameter("_Canceled", "-1", DataTypeSimple.Integer));
                CustomParameters.Add(new NamedParameter("_CanceledMessage", _canceledMessage, DataTypeSimple.String));
                return;
            }
            else
                semaphore.Dispose();

            
            // Runs before the Dispostapel reset, and both use the same Mandant id and current user
            // name.
            belnetor.Sage100.Wawi.Disposition.BusinessProcess.DisArtikelStatistikBenutzer.PrepareData(Mandant, (int)Mandant.Id, Mandant.Benutzer.Name);
            DisArtikelStatistikBenutzerData.ResetDispostapel(Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(),
                (int)Mandant.Id, Mandant.Id, Mandant.Benutzer.Name);

            if (!CustomParameters.Any(p => p.Name == "DispostapelSuche")) return;
            // TryGetItem is only reached after the Any check above, so the item exists; double
            // quotes are removed from the value before splitting.
            var dispostapelSuche = CustomParameters.TryGetItem("DispostapelSuche").Value.Replace("\"", "");
            if (string.IsNullOrWhiteSpace(dispostapelSuche)) return;
            // Split keeps empty entries, so "A;;B" gives three items, one of them empty, and a
            // non-blank string always yields at least one item.
            List<string> dispostapels = dispostapelSuche.Split(';').ToList();
            if (!dispostapels.Any()) return;


            // SetDispostapelMenge gets the parsed list, then SetDispostapelMengeDisponieren runs
            // without it; neither runs when the search value is absent or blank.
            DisArtikelStatistikBenutzerData.SetDispostapelMenge(Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(),
                (int)Mandant.Id, Mandant.Id, Mandant.Benutzer.Name, dispostapels);

            DisArtikelStatistikBenutzerData.SetDispostapelMengeDisponieren(Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(),
                (int)Mandant.Id, Mandant.Id, Mandant.Benutzer.Name);
        }

        protected override void ValidateResult(BusinessProcessResult result)
        {
            // Without a _Canceled parameter there is no cancel to report and the result is left as
            // it is.
            if (!this.CustomParameters.Any(p => p.Name == "_Canceled")) return;


            // Reads the flag that Prepare stores as "-1"; the message goes into both Error and
            // ErrorMessage before the throw, so the result carries it even when the exception is
            // caught.
            if (ConversionHelper.ToBoolean(this.CustomParameters.TryGetItem("_Canceled").Value))
            {
                string message = ConversionHelper.ToString(this.CustomParameters.TryGetItem("_CanceledMessage").Value);
                result.Error = new BusinessProcessException(message, new Exception(message));
                result.ErrorMessage = message;
                throw new Exception(message);
            }
        }

        #endregion
    }

}
