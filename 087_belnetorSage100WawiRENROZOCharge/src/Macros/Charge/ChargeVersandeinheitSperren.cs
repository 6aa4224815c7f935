/*
 * Blocks a shipping unit of a given document year through PalettenFreigabeManager.PaletteSperren,
 * using a block reason code, an optional description, a measure and a comment. Shipping unit, year
 * and reason code are validated first. Any invalid value throws OfficeLineException 25020, which
 * is caught below and reported as cancellation. A permission check from FreigabeManager for
 * changing a pallet block reason guards the call, and a denial that carries a message becomes an
 * error. Errors cancel the macro with a summary, while warnings alone are returned as
 * '_Warnungen'.
 */
using Renlarex.Shared.RealTimeData.Common;
using Renlarex.Core.Data;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using System;
using Renlarex.Shared.RealTimeData.Common.Enumerations;
using belnetor.Sage100.Integration.Logging;
using Renlarex.Core.Tools;
using System.Linq;
using belnetor.Sage100.Wawi.RENROZO.Chargen.Properties;
using Renlarex.OfficeLine.Shared;
using belnetor.Sage100.Wawi.RENROZO.Freigaben;
using belnetor.Sage100.Wawi.RENROZO.Chargen.Helper;
using TraceLog = belnetor.Sage100.Integration.Logging.TraceLog;

namespace belnetor.Sage100.Wawi.RENROZO.Chargen.RealTimeData.Macros.Charge;

public class ChargeVersandeinheitSperren : MacroProcessBase
{
    protected override string Name => "ChargeVersandeinheitSperren";

    protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
    {
        TraceLog.LogVerbose($"MacroProcess.Execute '{Name}'");

        var result = new NamedParameters();
        string buffer;

        try
        {
            cancel = false;
            cancelMessage = string.Empty;

            // Parsing uses long.Parse, so non-numeric text throws. Blank, 0 or negative values are
            // rejected with error 25020; for example, '-5' produces "Parameter '_Versandeinheit'
            // ist ungültig ('-5')".
            buffer = ConversionHelper.ToString(parameters.TryGetItem("_Versandeinheit")?.Value.FormatUnQuoted());
            long versandeinheit = 0;
            if (!string.IsNullOrWhiteSpace(buffer)) versandeinheit = long.Parse(buffer);
            if (versandeinheit <= 0) throw new OfficeLineException(25020, $"Parameter '_Versandeinheit' ist ungültig ('{buffer}')");

            buffer = ConversionHelper.ToString(parameters.TryGetItem("_Belegjahr")?.Value);
            short belegJahr = 0;
            if (!string.IsNullOrWhiteSpace(buffer)) belegJahr = buffer.ToInt16();
            // A blank, zero or negative document year is rejected before any permission check
            // runs.
            if (belegJahr <= 0) throw new OfficeLineException(25020, $"Parameter '_Belegjahr' ist ungültig ('{buffer}')");

            buffer = ConversionHelper.ToString(parameters.TryGetItem("_Sperrgrund")?.Value);
            short sperrgrund = 0;
            if (!string.IsNullOrWhiteSpace(buffer)) sperrgrund = buffer.ToInt16();
            // Only zero is rejected, so any non-zero code, including a negative one, is passed on
            // to the manager.
            if (sperrgrund == 0) throw new OfficeLineException(25020, $"Parameter '_Sperrgrund' ist ungültig ('{buffer}')");

            // These three texts are optional. A missing parameter leaves null, which is passed to
            // the manager unchanged.
            string? sperrgrundBezeichnung = parameters.TryGetItem("_SperrgrundBezeichnung")?.Value?.FormatUnQuoted();
            string? massnahme = parameters.TryGetItem("_Massnahme")?.Value?.FormatUnQuoted();
            string? kommentar = parameters.TryGetItem("_Kommentar")?.Value?.FormatUnQuoted();

            string currentUser = Context.CurrentUser;

            var applicationStateInfo = new ApplicationStateInfo();
            applicationStateInfo.Clear();

            var paletteSperreInfo = new ApplicationStateInfo();
            bool hatBerechtigung = true;
            // The permission check writes its messages into paletteSperreInfo, which is separate
            // from the macro's own state object.
            if (hatBerechtigung) hatBerechtigung = FreigabeManager.HatBerechtigungPaletteSperrgrundAendern(Mandant, currentUser, false, paletteSperreInfo);
            var infos = paletteSperreInfo?.GetDescriptionSummary();
            // A denial is turned into an error only when the check left a message, and that
            // message is logged first.
            if (!hatBerechtigung && !string.IsNullOrEmpty(infos))
            {
                TraceLog.LogError(infos);
                applicationStateInfo.AppendError(25020, infos);
            }

            // The block is written only when the permission step recorded nothing in the freshly
            // cleared state object.
            if (applicationStateInfo.Count == 0)
            {
                PalettenFreigabeManager.PaletteSperren(Mandant, versandeinheit, belegJahr, sperrgrund, sperrgrundBezeichnung, massnahme, kommentar, true, currentUser, applicationStateInfo);
            }

            if (applicationStateInfo.NumberOfErrors > 0)
            {
                // The errors are copied into their own object so that the cancel message
                // summarises errors without warnings.
                var errorsTmp = new ApplicationStateInfo();
                applicationStateInfo.Errors.ForEach(p => errorsTmp.Add(p));

                string sAktion = "Versandeinheit Sperrgrund setzen";
                string sDescrSumm = $"{sAktion}: {errorsTmp.GetDescriptionSummary()}";
                errorsTmp.Clear();

                TraceLog.LogError(sDescrSumm);
                cancel = true; cancelMessage = sDescrSumm;
                return result;
            }

            // Reaching this point means there were no errors, so the entries are warnings that are
            // returned rather than cancelling the macro.
            if (applicationStateInfo.Any())
            {
                string sAktion = "Versandeinheit Sperrgrund setzen";
                string sDescrSumm = $"{sAktion}: {applicationStateInfo.GetDescriptionSummary()}";

                TraceLog.LogWarning(sDescrSumm);

                var parameter = new NamedParameter("_Warnungen", sDescrSumm, DataTypeSimple.STRING);
                result.Add(parameter);
            }


            return result;
        }
        catch (Exception ex)
        {
            // Exceptions, including the validation errors above, are logged and their message
            // becomes the cancel message.
            TraceLog.LogException(ex);
            cancel = true;
            cancelMessage = ex.Message;
            return result;
        }
    }

    /// <summary>
    /// No setup is done here, because all the work happens in Execute.
    /// </summary>
    protected override void Prepare()
    {

    }
}
