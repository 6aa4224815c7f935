/*
 * Reads article number, batch, characteristic ID, special-release value, user and two pallet flags
 * from the macro parameters and passes them, with the current Mandant, to
 * ChargenFreigabeManager.ChargeSonderfreigabe. Problems are gathered in one ApplicationStateInfo
 * instead of being thrown. Any error cancels the macro with a summary that starts with the action
 * text from Resources. Warnings alone are logged and returned to the caller as a '_Warnungen'
 * string parameter. Exceptions are caught, logged and turned into cancellation carrying the
 * exception message.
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

namespace belnetor.Sage100.Wawi.RENROZO.Chargen.RealTimeData.Macros.Charge;

public class ChargeSonderfreigabeNeu : MacroProcessBase
{
    protected override string Name => "ChargeSonderfreigabeNeu";

    /// <summary>
    /// The returned set stays empty unless warnings are present, in which case it holds only the
    /// '_Warnungen' entry.
    /// </summary>
    protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
    {
        TraceLog.LogVerbose($"MacroProcess.Execute '{Name}'");

        var result = new NamedParameters();
        string buffer;

        try
        {
            // The ref outputs are reset first, so a run without errors or exceptions ends with
            // cancel false and an empty message.
            cancel = false;
            cancelMessage = string.Empty;

            string artikelnummer = parameters.TryGetItem("_Artikelnummer")?.Value?.FormatUnQuoted();
            string charge = parameters.TryGetItem("_Charge")?.Value?.FormatUnQuoted();

            buffer = ConversionHelper.ToString(parameters.TryGetItem("_AuspraegungID")?.Value);
            // A missing or blank '_AuspraegungID' keeps 0, and that 0 is passed on as the
            // characteristic number.
            int auspraegungsummer = 0;
            if (!string.IsNullOrWhiteSpace(buffer))
                auspraegungsummer = buffer.ToInt32();

            bool mitPaletten = false;
            // Flag names are compared case-insensitively by upper-casing both sides. An absent
            // flag stays false, and only a value whose ToBoolean result is true sets it.
            if (parameters.Any(p => p.Name.ToUpper() == "MitPaletten".ToUpper()))
                mitPaletten = parameters.FirstOrDefault(p => p.Name.ToUpper() == "MitPaletten".ToUpper())?.Value.ToBoolean() == true;

            bool einzelLoeschenMitPaletten = false;
            if (parameters.Any(p => p.Name.ToUpper() == "NurPalettenInBestand".ToUpper()))
                einzelLoeschenMitPaletten = parameters.FirstOrDefault(p => p.Name.ToUpper() == "NurPalettenInBestand".ToUpper())?.Value.ToBoolean() == true;

            string? benutzer = parameters.TryGetItem("_Benutzer")?.Value?.FormatUnQuoted();

            // Stays null when '_Sonderfreigabe' is missing or blank: '' gives null, while '3'
            // gives 3. A null value is recorded as error 25020 and the manager is not called.
            int? sonderfreigabe = null;
            buffer = ConversionHelper.ToString(parameters.TryGetItem("_Sonderfreigabe")?.Value);
            if (!string.IsNullOrWhiteSpace(buffer)) sonderfreigabe = buffer.ToInt32();

            var applicationStateInfo = new ApplicationStateInfo();
            if (sonderfreigabe == null)
                applicationStateInfo.AppendError(25020, "Parameter '_Sonderfreigabe' nicht angegeben.");
            else
            {
                // This branch runs only with a non-null value, so GetValueOrDefault yields the
                // given number, for example 3. The manager records its errors and warnings in
                // applicationStateInfo.
                belnetor.Sage100.Wawi.RENROZO.Freigaben.ChargenFreigabeManager.ChargeSonderfreigabe(Mandant, artikelnummer, auspraegungsummer, charge, sonderfreigabe.GetValueOrDefault(), null, mitPaletten, einzelLoeschenMitPaletten,
                                                                                              false, true, benutzer, applicationStateInfo);
            }

            if (applicationStateInfo.NumberOfErrors > 0)
            {
                // The errors are copied into a separate state object so that the summary lists
                // only errors and no warnings.
                var errorsTmp = new ApplicationStateInfo();
                applicationStateInfo.Errors.ForEach(p => errorsTmp.Add(p));

                string sAktion = Resources.ActionChargenSonderfreigabeSetzen;
                string sDescrSumm = $"{sAktion}: {errorsTmp.GetDescriptionSummary()}";
                errorsTmp.Clear();

                TraceLog.LogError(sDescrSumm);
                cancel = true; cancelMessage = sDescrSumm;
                return result;
            }

            // This point is reached only when there are no errors, so any remaining entries are
            // warnings. They do not cancel the macro and are sent back as '_Warnungen'.
            if (applicationStateInfo.Any())
            {
                string sAktion = Resources.ActionChargenSonderfreigabeSetzen;
                string sDescrSumm = $"{sAktion}: {applicationStateInfo.GetDescriptionSummary()}";

                TraceLog.LogWarning(sDescrSumm);

                var parameter = new NamedParameter("_Warnungen", sDescrSumm, DataTypeSimple.STRING);
                result.Add(parameter);
            }


            return result;
        }
        catch (Exception ex)
        {
            // Any exception thrown above ends the macro as a cancellation with that exception's
            // message, after being logged.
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
