/*
 * Releases a Versandeinheit identified by its number and Belegjahr. Execute validates both
 * parameters and throws OfficeLineException 25020 for a missing, blank or non-positive value, and
 * the catch block turns that into a cancel carrying the message. It then asks
 * PalettenFreigabeManager whether the current user may release a Palette and change its
 * Sperrgrund. Only when those checks leave errors empty does it call PaletteFreigeben, which
 * appends its own results to the same object. Counted errors cancel with a summary, and remaining
 * entries are returned as _Warnungen.
 */
using Renlarex.Core.Data;
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.Wawi.RENROZO.Freigaben;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Data.Devices.Main;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.Shared.RealTimeData.Common;
using Renlarex.Shared.RealTimeData.Common.Enumerations;
using System;
using System.Linq;

namespace belnetor.Sage100.Wawi.RENROZO.Chargen.RealTimeData.Macros.Charge
{
    public class ChargeVersandeinheitFreigeben : MacroProcessBase
    {
        protected override string Name => nameof(ChargeVersandeinheitFreigeben);

        protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            TraceLog.LogVerbose($"MacroProcess.Execute '{Name}'");

            var rueckgabeParameters = new NamedParameters();

            try
            {
                cancel = false;
                cancelMessage = string.Empty;

                // --- Parameter einlesen und prüfen ------------------------
                string inputTmp = parameters.TryGetItem("_Versandeinheit")?.Value.FormatUnQuoted();
                string inputVersandeinheitNummer = ConversionHelper.ToString(inputTmp);

                long versandeinheitNummer = 0;
                if (!string.IsNullOrWhiteSpace(inputVersandeinheitNummer))
                    versandeinheitNummer = long.Parse(inputVersandeinheitNummer);

                // Missing input keeps 0, so an absent value and a zero or negative number all fail
                // here. For example, '_Versandeinheit' = '-5' gives the message ending in ('-5').
                if (versandeinheitNummer <= 0)
                    throw new OfficeLineException(25020, $"Parameter '_Versandeinheit' ist ungültig ('{inputVersandeinheitNummer}')");

                string inputBelegjahr = ConversionHelper.ToString(parameters.TryGetItem("_Belegjahr")?.Value);
                short belegJahr = 0;
                if (!string.IsNullOrWhiteSpace(inputBelegjahr))
                    belegJahr = ConversionHelper.ToInt16(inputBelegjahr);

                // The same rule applies to _Belegjahr: an absent, blank, zero or negative value
                // throws before any manager call.
                if (belegJahr <= 0)
                    throw new OfficeLineException(25020, $"Parameter '_Belegjahr' ist ungültig ('{inputBelegjahr}')");

                // --- Aufrufer holen (Benutzer) ----------------------------
                string calledBy = Context.CurrentUser;

                // --- ErrorHandling initialisieren -------------------------
                var errors = new ApplicationStateInfo();
                errors.Clear();

                // --- Berechtigung prüfen ----------------------------------
                var errorsTmp = new ApplicationStateInfo();
                // errorsTmp is replaced by the out argument. The second check runs only if the
                // first one passes, and it writes into that same object, so one summary covers
                // whichever check failed.
                bool ok = PalettenFreigabeManager.HatBerechtigungPaletteFreigeben(Mandant, calledBy, out errorsTmp);

                if (ok)
                    ok = PalettenFreigabeManager.HatBerechtigungPaletteSperrgrundAendern(Mandant, calledBy, true, errorsTmp);

                string errMsg = errorsTmp?.GetDescriptionSummary();
                // A failed check is copied into errors only when it produced summary text.
                // errors.Count then decides whether the release runs.
                if (!ok && !string.IsNullOrEmpty(errMsg))
                {
                    TraceLog.LogError(errMsg);
                    errors.AppendError(25020, errMsg);
                }

                // --- Versandeinheit freigeben -----------------------------
                if (errors.Count == 0)
                {
                    // The manager appends its outcome to errors, which the following checks read.
                    PalettenFreigabeManager.PaletteFreigeben(Mandant, versandeinheitNummer, belegJahr, true, calledBy, errors);
                }

                // --- Fehlerbehandlung -------------------------------------
                if (errors.NumberOfErrors > 0)
                {
                    // The summary is built from a copy of the errors and prefixed with
                    // 'Versandeinheit freigeben', and the macro cancels with it.
                    var errorsTmp2 = new ApplicationStateInfo();
                    errors.Errors.ForEach(p => errorsTmp2.Add(p));
                    string fehlerInfo = "Versandeinheit freigeben";
                    string tmpMessage = $"{fehlerInfo}: {errorsTmp2.GetDescriptionSummary()}";
                    errorsTmp2.Clear();
                    TraceLog.LogError(tmpMessage);

                    cancel = true;
                    cancelMessage = tmpMessage;
                    return rueckgabeParameters;
                }

                // --- Warnungen zurückgeben --------------------------------
                if (errors.Any())
                {
                    // This is reached only without counted errors, so other entries become the
                    // _Warnungen output and the macro still succeeds.
                    string fehlerInfo = "Versandeinheit freigeben";
                    string tmpMessage = $"{fehlerInfo}: {errors.GetDescriptionSummary()}";
                    TraceLog.LogWarning(tmpMessage);

                    var np = new NamedParameter("_Warnungen", tmpMessage, DataTypeSimple.String);
                    rueckgabeParameters.Add(np);
                }

                return rueckgabeParameters;
            }
            catch (Exception exc)
            {
                // Validation failures thrown above also end here, so their text reaches the caller
                // through cancelMessage.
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
