/*
 * Handles GetMandantProperty, PeriodeEntsperren or PeriodeSperren for the current Mandant,
 * depending on _Method. Every input is read and converted up front. For the two period actions,
 * the value stored in the ModusPeriodenSperrung Mandant property then decides how PeriodeManager
 * is driven. In OLStandard mode it calls ExecuteOLStandard with a single period bound. In
 * BenutzerDefiniert mode it first calls PrepareBenutzerPerioden with year, period and user ranges
 * and four area flags, and only then ExecuteBenutzerPerioden. Failures set cancel and the message
 * instead of propagating.
 */
using belnetor.Sage100.Wawi.Extension.BusinessLogic;
using static belnetor.Sage100.Wawi.Extension.Enum;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.Shared.RealTimeData.Common;

namespace belnetor.Sage100.Wawi.Extension.RealTimeData
{
    public class MacroProcessPeriodeSperrenEntsperren : MacroProcessBase
    {
        #region Properties

        protected override string Name => "MacroProcessPeriodeSperrenEntsperren";
        #endregion

        protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            try
            {
                cancel = false;
                cancelMessage = string.Empty;

                // The mode is read once here for both period actions; the GetMandantProperty case
                // reads the same property again on its own.
                var manProp = Mandant.PropertyManager.PropertiesAllUsers.GetInt32((int)Enum.MandantProperty.ModusPeriodenSperrung);
                var method = parameters.TryGetItem("_Method").Value;
                // These inputs are read for every action, including GetMandantProperty, which uses
                // none of them.
                var jahr = ConversionHelper.ToInt16(parameters.TryGetItem("_Jahr")?.Value);
                var periodeVon = ConversionHelper.ToInt32(parameters.TryGetItem("_PeriodeVon")?.Value);
                var periodeBis = ConversionHelper.ToInt32(parameters.TryGetItem("_PeriodeBis")?.Value);
                var benutzerVon = parameters.TryGetItem("_BenutzerVon")?.Value;
                var benutzerBis = parameters.TryGetItem("_BenutzerBis")?.Value;
                var alleBenutzer = ConversionHelper.ToBoolean(parameters.TryGetItem("_AlleBenutzer")?.Value);
                var gesperrtEinkauf = ConversionHelper.ToBoolean(parameters.TryGetItem("_GesperrtEinkauf")?.Value);
                var gesperrtVerkauf = ConversionHelper.ToBoolean(parameters.TryGetItem("_GesperrtVerkauf")?.Value);
                var gesperrtLager = ConversionHelper.ToBoolean(parameters.TryGetItem("_GesperrtLager")?.Value);
                var gesperrtProduktion = ConversionHelper.ToBoolean(parameters.TryGetItem("_GesperrtProduktion")?.Value);
                var datenUeberschreiben = ConversionHelper.ToBoolean(parameters.TryGetItem("_DatenUeberschreiben")?.Value);

                switch (method)
                {
                    case "GetMandantProperty":
                        // The mode is written as text into the _ManProp parameter so that the
                        // caller can read it from the returned parameters. That parameter is
                        // expected to be present; otherwise the access throws and the catch sets
                        // cancel.
                        parameters.TryGetItem("_ManProp").Value = Mandant.PropertyManager.PropertiesAllUsers.GetInt32((int)Enum.MandantProperty.ModusPeriodenSperrung).ToString();
                        break;
                    case "PeriodeEntsperren":
                        // _PeriodeEntsperrenAb must be supplied, because without it the .Value
                        // access throws and the catch block cancels the run.
                        var periodeEntsperrenAb = ConversionHelper.ToInt32(parameters.TryGetItem("_PeriodeEntsperrenAb").Value);

                        // datenUeberschreiben reaches the manager in either mode. The two mode
                        // checks compare against SperrModus values, so a stored mode matching
                        // neither value leaves the periods untouched.
                        var periodenManagerEntsperren = new PeriodeManager(Mandant, SperrTyp.Entsperren, datenUeberschreiben);
                        if (manProp == (int)SperrModus.OLStandard) periodenManagerEntsperren.ExecuteOLStandard(periodeEntsperrenAb);
                        if (manProp == (int)SperrModus.BenutzerDefiniert)
                        {
                            // The order matters: PrepareBenutzerPerioden sets up the year, period
                            // range, user range, area flags and the all-users switch, and only
                            // ExecuteBenutzerPerioden afterwards applies them.
                            periodenManagerEntsperren.PrepareBenutzerPerioden(jahr, periodeVon, periodeBis, benutzerVon, benutzerBis, gesperrtVerkauf, gesperrtEinkauf, gesperrtLager, gesperrtProduktion, alleBenutzer);
                            periodenManagerEntsperren.ExecuteBenutzerPerioden();
                        }
                        break;
                    case "PeriodeSperren":
                        // This case mirrors PeriodeEntsperren, but it uses the _PeriodeSperrenBis
                        // bound, which is also required, and SperrTyp.Sperren.
                        var periodeSperrenBis = ConversionHelper.ToInt32(parameters.TryGetItem("_PeriodeSperrenBis").Value);

                        var periodenManagerSperren = new PeriodeManager(Mandant, SperrTyp.Sperren, datenUeberschreiben);
                        if (manProp == (int)SperrModus.OLStandard) periodenManagerSperren.ExecuteOLStandard(periodeSperrenBis);
                        if (manProp == (int)SperrModus.BenutzerDefiniert)
                        {
                            periodenManagerSperren.PrepareBenutzerPerioden(jahr, periodeVon, periodeBis, benutzerVon, benutzerBis, gesperrtVerkauf, gesperrtEinkauf, gesperrtLager, gesperrtProduktion, alleBenutzer);
                            periodenManagerSperren.ExecuteBenutzerPerioden();
                        }
                        break;
                }

                return parameters;
            }
            catch (System.Exception ex)
            {
                // Any exception, including a failed conversion or a missing required parameter, is
                // reported through cancel and cancelMessage, and the parameters still go back to
                // the caller.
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
