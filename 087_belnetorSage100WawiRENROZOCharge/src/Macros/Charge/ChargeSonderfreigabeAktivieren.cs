/*
 * Sets a Sonderfreigabe on an article's Charge active or inactive, according to _Aktiv. Execute
 * reads article number, Charge, _AuspraegungID, the Sonderfreigabe number and the flag from the
 * named parameters. It passes them with the current user to
 * ChargenFreigabeManager.ChargeSonderfreigabeAktivieren, which reports into a shared
 * ApplicationStateInfo. Counted errors cancel the macro with a summary message, and other entries
 * come back as a _Warnungen output parameter. Any exception is logged and also ends in a cancel
 * carrying the exception text.
 */
using Renlarex.Core.Data;
using belnetor.RENROZO.Chargen;
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.Wawi.RENROZO.Freigaben;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.Shared.RealTimeData.Common;
using Renlarex.Shared.RealTimeData.Common.Enumerations;
using System;
using System.Linq;

namespace belnetor.Sage100.Wawi.RENROZO.Chargen.RealTimeData.Macros.Charge
{
    public class ChargeSonderfreigabeAktivieren : MacroProcessBase
    {
        protected override string Name => nameof(ChargeSonderfreigabeAktivieren);

        protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            TraceLog.LogVerbose($"MacroProcess.Execute '{Name}'");

            var rueckgabeParameters = new NamedParameters();

            try
            {
                // The ref outputs are reset first, so the caller sees success unless a later step
                // sets them.
                cancel = false;
                cancelMessage = string.Empty;

                string itemNo = parameters.TryGetItem("_Artikelnummer")?.Value?.FormatUnQuoted();
                string charge = parameters.TryGetItem("_Charge")?.Value?.FormatUnQuoted();

                // _AuspraegungID is read as text, and a missing or blank value leaves 0 rather
                // than being converted.
                string strValue = ConversionHelper.ToString(parameters.TryGetItem("_AuspraegungID")?.Value);
                int auspraegungID = 0;
                if (!string.IsNullOrWhiteSpace(strValue))
                    auspraegungID = ConversionHelper.ToInt32(strValue);

                bool freigeben = ConversionHelper.ToBoolean(parameters.TryGetItem("_Aktiv")?.Value);
                string userName = Context.CurrentUser;

                // Both flags are fixed in this macro, so every call passes true and false for
                // them.
                bool updateChargeFreigabeTabelle = true;
                bool replaceChargesFromOrigin = false;

                int? sonderfreigabeNummer = null;
                // A missing or blank _Sonderfreigabe leaves null, which records error 25020 below
                // instead of calling the manager.
                strValue = ConversionHelper.ToString(parameters.TryGetItem("_Sonderfreigabe")?.Value);
                if (!string.IsNullOrWhiteSpace(strValue))
                    sonderfreigabeNummer = ConversionHelper.ToInt32(strValue);

                // Errorhandling
                var errors = new ApplicationStateInfo();

                // Parameter überprüfen
                if (sonderfreigabeNummer == null)
                    errors.AppendError(25020, "Parameter '_Sonderfreigabe' nicht angegeben.");
                else
                {
                    // GetValueOrDefault cannot fall back to 0 here, because this branch runs only
                    // with a set number. The manager reports problems by appending them to errors,
                    // not through a return value.
                    ChargenFreigabeManager.ChargeSonderfreigabeAktivieren(Mandant, itemNo, auspraegungID, charge, sonderfreigabeNummer.GetValueOrDefault(), freigeben, updateChargeFreigabeTabelle,
                                                                          replaceChargesFromOrigin,
                                                                          false,
                                                                          true,
                                                                          userName,
                                                                          errors);
                }

                // Fehlerbehandlung
                if (errors.NumberOfErrors > 0)
                {
                    // The errors are copied into a separate ApplicationStateInfo and summarised
                    // into one message prefixed with the action text, and then the copy is
                    // cleared. The macro then cancels with that message and an empty result.
                    var errorsTmp = new ApplicationStateInfo();
                    errors.Errors.ForEach(p => errorsTmp.Add(p));
                    string tmpMessage = $"Sonderfreigabe ändern: {errorsTmp.GetDescriptionSummary()}";
                    errorsTmp.Clear();
                    TraceLog.LogError(tmpMessage);

                    cancel = true;
                    cancelMessage = tmpMessage;
                    return rueckgabeParameters;
                }

                // Warnungen vorhanden ?
                if (errors.Any())
                {
                    // This is reached only when no errors are counted, so any remaining entries
                    // are returned as text under _Warnungen while the macro still succeeds.
                    string tmpMessage = $"Sonderfreigabe ändern: {errors.GetDescriptionSummary()}";
                    TraceLog.LogWarning(tmpMessage);

                    var np = new NamedParameter("_Warnungen", tmpMessage, DataTypeSimple.String);
                    rueckgabeParameters.Add(np);
                }

                // fertig
                return rueckgabeParameters;
            }
            catch (Exception exc)
            {
                // Any exception cancels the macro with its message and returns the empty parameter
                // set.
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
