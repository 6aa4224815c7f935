/*
 * Creates a Gelangensbestaetigung for a customer and date range through
 * GelangensbestaetigungHelper and returns its id in _Id. The helper receives the customer, the
 * dates, the batch and serial-number flags, the mode and a fresh ApplicationStateInfo. Execute
 * runs only after Prepare succeeds. A failed Prepare cancels with the helper's error summary or a
 * fixed message, and any exception cancels with its message.
 */
using System;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.Shared.RealTimeData.Common;
using Renlarex.Core.Tools;
using Renlarex.Core.Data;
using belnetor.Sage100.Wawi.ErwKundLiefPflege.Data;
using belnetor.Sage100.Wawi.ErwKundLiefPflege.Entities;
using belnetor.Sage100.Wawi.ErwKundLiefPflege.Helper;
using Renlarex.OfficeLine.Shared;

namespace belnetor.Sage100.Wawi.ErwKundLiefPflege.RealTimeData.Macros.Gelangensbestaetigung
{
    public class GelangensbestaetigungMacro : MacroProcessBase
    {
        protected override string Name
        {
            get { return "GelangensbestaetigungMacro"; }
        }

        protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            try
            {
                var id = ConversionHelper.ToInt32(parameters.TryGetItem("_Id").Value);
                var kunde = ConversionHelper.ToString(parameters.TryGetItem("_Kunde").Value);
                var datumVon = ConversionHelper.ToDateTime(parameters.TryGetItem("_DatumVon").Value);
                var datumBis = ConversionHelper.ToDateTime(parameters.TryGetItem("_DatumBis").Value);
                var mitChargen = ConversionHelper.ToBoolean(parameters.TryGetItem("_MitChargen").Value);
                var mitSeriennummern = ConversionHelper.ToBoolean(parameters.TryGetItem("_MitSeriennummern").Value);
                // _Modus arrives as an integer and is cast directly to GelangensbestaetigungModus.
                var modus = (Konstanten.GelangensbestaetigungModus) ConversionHelper.ToInt32(parameters.TryGetItem("_Modus").Value);
                var applicationStateInfo = new Renlarex.OfficeLine.Shared.ApplicationStateInfo();
                var helper = new GelangensbestaetigungHelper(this.Mandant, kunde, datumVon, datumBis, mitChargen, mitSeriennummern, modus, applicationStateInfo);
                // The id returned by Execute replaces the incoming _Id value.
                if (helper.Prepare()) id = helper.Execute();
                else
                {
                    cancel = true;
                    // The helper's collected errors come first, and the fixed German text is used
                    // only when the helper reported none.
                    if (helper.Errors.Count > 0) cancelMessage = helper.Errors.GetDescriptionSummary();
                    else cancelMessage = "Fehler bei der Druckaufbereitung!";
                    return parameters;
                }
                // Writes the new id back as a string into the same parameter, so the caller reads
                // the result from _Id.
                parameters.TryGetItem("_Id").Value = id.ToString();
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
