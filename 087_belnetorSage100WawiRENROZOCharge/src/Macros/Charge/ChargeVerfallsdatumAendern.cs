/*
 * Passes article number, Charge, _AuspraegungID, a comment and the current user to
 * ChargenMhdProtokollData.ChargenVerfallsdatumAendernProtollieren. Afterwards the local
 * ApplicationStateInfo is checked the same way as in the other Charge macros. Counted errors
 * cancel with a summary prefixed by a resource text, and other entries are returned as _Warnungen.
 * Any exception is logged and cancels the macro with its message.
 */
using Renlarex.Core.Data;
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.Wawi.RENROZO.Chargen.Data;
using belnetor.Sage100.Wawi.RENROZO.Chargen.Properties;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.Shared.RealTimeData.Common;
using System;
using System.Linq;

namespace belnetor.Sage100.Wawi.RENROZO.Chargen.RealTimeData.Macros.Charge
{
    public class ChargeVerfallsdatumAendern : MacroProcessBase
    {
        protected override string Name => nameof(ChargeVerfallsdatumAendern);

        protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            TraceLog.LogVerbose($"MacroProcess.Execute '{Name}'");
            NamedParameters rueckgabeParameters = new NamedParameters();

            try
            {
                cancel = false;
                cancelMessage = string.Empty;

                // Eintrag aus den Parametern holen
                var eintrag = parameters.TryGetItem("_Artikelnummer")?.Value?.FormatUnQuoted();
                // eintrag is reused as a scratch variable for each parameter before its value is
                // copied into its own local.
                string artikel = eintrag;

                eintrag = parameters.TryGetItem("_Charge")?.Value?.FormatUnQuoted();
                string charge = eintrag;

                // A missing or blank _AuspraegungID keeps 0, and only non-blank text is converted
                // to an integer.
                eintrag = ConversionHelper.ToString(parameters.TryGetItem("_AuspraegungID")?.Value);
                int auspraegungID = 0;
                if (!string.IsNullOrWhiteSpace(eintrag))
                    auspraegungID = ConversionHelper.ToInt32(eintrag);

                eintrag = parameters.TryGetItem("_Kommentar")?.Value?.FormatUnQuoted();
                string kommentar = eintrag;

                // The acting user comes from the macro context, not from the parameters.
                string user = Context.CurrentUser;

                // in Errorhandling packen, das wir auswerten wollen
                var errors = new ApplicationStateInfo();

                // Klasse aufrufen
                ChargenMhdProtokollData.ChargenVerfallsdatumAendernProtollieren(Mandant, artikel, auspraegungID, charge, kommentar, user);

                // Fehlerbehandlung
                if (errors.NumberOfErrors > 0)
                {
                    var errorsTmp = new ApplicationStateInfo();
                    errors.Errors.ForEach(p => errorsTmp.Add(p));
                    // The message prefix comes from Resources.ActionChargeVerfallsdatumAendern, so
                    // its wording lives in the resources rather than in this code.
                    string fehlerInfo = Resources.ActionChargeVerfallsdatumAendern;
                    string tmpMessage = fehlerInfo + ": " + errorsTmp.GetDescriptionSummary();
                    errorsTmp.Clear();
                    TraceLog.LogError(tmpMessage);

                    cancel = true;
                    cancelMessage = tmpMessage;
                    return rueckgabeParameters;
                }

                // Warnungen vorhanden ?
                if (errors.Any())
                {
                    // This is reached only when no errors are counted, so other entries become the
                    // _Warnungen output and the macro still succeeds.
                    string fehlerInfo = Resources.ActionChargeVerfallsdatumAendern;
                    string tmpMessage = fehlerInfo + ": " + errors.GetDescriptionSummary();
                    TraceLog.LogWarning(tmpMessage);

                    var np = new NamedParameter("_Warnungen", tmpMessage, Renlarex.Shared.RealTimeData.Common.Enumerations.DataTypeSimple.String);
                    rueckgabeParameters.Add(np);
                }

                // fertig
                return rueckgabeParameters;
            }
            catch (Exception exc)
            {
                // Exceptions raised anywhere in the try block, including inside the protocol call,
                // are logged and turn into a cancel with the exception message.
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
