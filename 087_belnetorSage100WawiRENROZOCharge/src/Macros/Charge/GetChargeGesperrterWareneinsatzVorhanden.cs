/*
 * Counts how many entries in the Wareneinsatz hierarchy of a Charge have each of two
 * WEFreigabeStatus values. Execute builds a key from article number, _AuspraegungID and Charge. It
 * reads the hierarchy through WareneinsatzChargenData.GetHierarchieIn on the mandant's current
 * connection and transaction. The counts come back as _AnzahlGesperrt and _AnzahlSonderfreigabe,
 * and any exception cancels the macro with its message.
 */
using belnetor.RENROZO.Chargen;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Logging;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.Shared.RealTimeData.Common;
using System;
using System.Linq;

namespace belnetor.Sage100.Wawi.RENROZO.Chargen.RealTimeData.Macros.Charge
{
    public class GetChargeGesperrterWareneinsatzVorhanden : MacroProcessBase
    {
        protected override string Name => nameof(GetChargeGesperrterWareneinsatzVorhanden);

        protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            TraceLog.LogVerbose($"MacroProcess.Execute '{Name}'");

            NamedParameters rueckgabeParameters = new NamedParameters();

            try
            {
                cancel = false;
                cancelMessage = string.Empty;

                string artikel = parameters.TryGetItem("_Artikelnummer")?.Value?.FormatUnQuoted();
                string charge = parameters.TryGetItem("_Charge")?.Value?.FormatUnQuoted();
                string tmpAuspraegungID = ConversionHelper.ToString(parameters.TryGetItem("_AuspraegungID")?.Value);
                int auspraegungID = 0;
                if (!string.IsNullOrWhiteSpace(tmpAuspraegungID))
                    auspraegungID = ConversionHelper.ToInt32(tmpAuspraegungID);
                // A mandant property value, converted to Int16, is passed to the hierarchy query
                // as vonWarenannahme.
                var vonWarenannahme = ConversionHelper.ToInt16(Mandant.PropertyManager.GetValue(250203821));

                // The key joins the three values with '::'. For example, article 'A100',
                // AuspraegungID 0 and Charge 'C7' give 'A100::0::C7', and a missing AuspraegungID
                // appears as 0.
                string key = string.Format("{0}::{1}::{2}", artikel, auspraegungID, charge);

                var wareneinsatzHierarchieItems = WareneinsatzChargenData.GetHierarchieIn(Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(), Mandant.Id, key, vonWarenannahme);

                // Entries with status 1 are counted for _AnzahlGesperrt and those with status 4
                // for _AnzahlSonderfreigabe. Other statuses are ignored, and an empty hierarchy
                // yields 0 for both.
                var anzahlGesperrt = wareneinsatzHierarchieItems.Count(p => p.WEFreigabeStatus == 1);
                var anzahlSonderfreigabe = wareneinsatzHierarchieItems.Count(p => p.WEFreigabeStatus == 4);
                rueckgabeParameters.Add(new NamedParameter("_AnzahlGesperrt", ConversionHelper.ToString(anzahlGesperrt, true), Renlarex.Shared.RealTimeData.Common.Enumerations.DataTypeSimple.Int32));
                rueckgabeParameters.Add(new NamedParameter("_AnzahlSonderfreigabe", ConversionHelper.ToString(anzahlSonderfreigabe, true), Renlarex.Shared.RealTimeData.Common.Enumerations.DataTypeSimple.Int32));

                // Fertig
                return rueckgabeParameters;
            }
            catch (Exception exc)
            {
                // On an exception neither count is returned, so callers see only the cancel flag
                // and message.
                TraceLog.LogException(exc);
                cancel = true;
                cancelMessage = exc.Message;

                return rueckgabeParameters;
            }
        }

        protected override void Prepare()
        {

        }
    }
}
