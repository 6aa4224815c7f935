/*
 * Reports whether a Charge exists for an article and AuspraegungID. Execute reads the three values
 * and queries ChargeData.ChargeExists on the mandant's current connection and transaction. It
 * returns the result as the _ChargeExists output parameter, and exceptions are logged and cancel
 * the macro with their message.
 */
using belnetor.Shared.Data;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Logging;
using Renlarex.Core.Data;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.Shared.RealTimeData.Common.Enumerations;
using System;
using Renlarex.Shared.RealTimeData.Common;

namespace belnetor.Sage100.Wawi.RENROZO.Chargen.RealTimeData.Macros.Charge
{
    public class GetChargeVorhanden : MacroProcessBase
    {
        protected override string Name => nameof(GetChargeVorhanden);

        protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            TraceLog.LogVerbose($"MacroProcess.Execute '{Name}'");

            NamedParameters rueckgabeParameters = new NamedParameters();

            try
            {
                cancel = false;
                cancelMessage = string.Empty;

                // Eintrag aus den Parametern holen
                var artikelNrValue = parameters.TryGetItem("Artikelnummer")?.Value?.FormatUnQuoted();

                // The parameter keys here carry no leading underscore, unlike the other Charge
                // macros, so callers must send Artikelnummer, Charge and AuspraegungID under
                // exactly these names.
                var chargenValue = parameters.TryGetItem("Charge")?.Value?.FormatUnQuoted();

                // A missing or blank AuspraegungID keeps 0 and is queried as such.
                var auspraegungIdValue = ConversionHelper.ToString(parameters.TryGetItem("AuspraegungID")?.Value);
                int auspraegungID = 0;
                if (!string.IsNullOrWhiteSpace(auspraegungIdValue))
                    auspraegungID = ConversionHelper.ToInt32(auspraegungIdValue);

                // in Errorhandling packen aber nicht auswerten
                var errorHandling = new ApplicationStateInfo();

                //Vorhanden prüfen
                bool exists =
                    ChargeData.ChargeExists(Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(), Mandant.Id, artikelNrValue, auspraegungID, chargenValue);

                // in Rückgabe-Parameter fuellen
                var np = new NamedParameter("_ChargeExists", ConversionHelper.ToString(exists, true), DataTypeSimple.Int32);
                // The boolean is converted to text with ConversionHelper.ToString(exists, true)
                // and declared as Int32 for the caller.
                rueckgabeParameters.Add(np);

                // fertig
                return rueckgabeParameters;
            }
            catch (Exception exc)
            {
                // On an exception no _ChargeExists value is returned, so callers see only the
                // cancel flag and message.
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
