/*
 * Handles a macro that creates production orders, and loads and saves the current user's settings
 * for it. Execute reads the "_Method" parameter and passes the call to one of three handlers. Each
 * handler reports failure by setting cancel and cancelMessage rather than throwing, and it returns
 * the parameter collection it received. The get and set handlers move four short-integer settings
 * between the parameters and the user's preferences under one fixed key path. The create handler
 * checks the licence, copies underscore-prefixed parameters into a ParameterBag, runs an
 * FaBuildEngine through Init, Prepare and Execute, and writes the result count and a session id
 * back into the parameters.
 */
using belnetor.Disposition;
using belnetor.Sage100.Wawi.Disposition.Helpers;
using Renlarex.Core.Data;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.ControlCenter.Shared;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.Pps.FertigungsauftragController.Shared;
using Renlarex.Pps.FertigungsauftragController.Shared.Dto;
using Renlarex.Shared.RealTimeData.Common;
using Renlarex.Shared.RealTimeData.Core;
using System;
using System.Linq;

namespace belnetor.Sage100.Wawi.Disposition.RealTimeData.Macros
{
    /// <summary>
    /// Declares no fields of its own, so nothing is carried from one call to the next; each call
    /// uses only what the base class supplies (Context, Mandant).
    /// </summary>
    public class ProduktionsauftragErstellen : MacroProcessBase
    {
        #region Overrides
        protected override string Name
        {
            get { return "ProduktionsauftragErstellen"; }
        }

        protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            try
            {
                // _Method selects the handler. An unknown or missing name falls to the default
                // branch, which leaves the parameters untouched and does not cancel.
                var methodName = ConversionHelper.ToString(parameters.TryGetItem("_Method").Value);
                switch (methodName)
                {
                    case "ProduktionsauftragErstellenExecute":
                        return HandleProduktionsauftragErstellen(parameters, ref cancel, ref cancelMessage);

                    case "ProduktionsauftragErstellenSetPreferences":
                        return HandleSetPreferences(parameters, ref cancel, ref cancelMessage);

                    case "ProduktionsauftragErstellenGetPreferences":
                        return HandleGetPreferences(parameters, ref cancel, ref cancelMessage);

                    default:
                        cancel = false;
                        cancelMessage = String.Empty;
                        return parameters;
                }
            }
            catch (Exception e)
            {
                // An exception raised during dispatch, such as one from reading _Method, becomes a
                // cancel carrying the exception text and is not passed on.
                cancel = true;
                cancelMessage = e.Message;
                return parameters;
            }
        }

        /// <summary>
        /// Left empty because each handler gets its connection and builds its objects inside its
        /// own call.
        /// </summary>
        protected override void Prepare()
        {
        }
        #endregion Overrides

        #region Private Methods

        private NamedParameters HandleGetPreferences(NamedParameters parameters, ref bool cancel, ref String cancelMessage)
        {
            try
            {
                // The last argument of each GetPreference call is the default used when the user
                // has no stored value: -1 for MitUnterbaugruppen, SofortEinlasten and
                // Kapazitaetsbelegung, and 0 for Losgroesse. Each string is then converted to a
                // short.
                var mandant = OfficeLineConnectionInfo.GetConnectionInfo(Context).Mandant;
                //Beispiel Preferences lesen
                var mitUnterbaugruppen = ConversionHelper.ToInt16(mandant.Benutzer.GetPreference("Pps", "Form", "Disposition.ProduktionsauftragErstellen", "MitUnterbaugruppen", "-1"));
                var losgroesse = ConversionHelper.ToInt16(mandant.Benutzer.GetPreference("Pps", "Form", "Disposition.ProduktionsauftragErstellen", "Losgroesse", "0"));
                // The stored preference key is SofortEinlasten, while the parameter exchanged with
                // the caller is named Einlasten. HandleSetPreferences maps the name back the same
                // way.
                var einlasten = ConversionHelper.ToInt16(mandant.Benutzer.GetPreference("Pps", "Form", "Disposition.ProduktionsauftragErstellen", "SofortEinlasten", "-1"));
                var kapazitaetsbelegung = ConversionHelper.ToInt16(mandant.Benutzer.GetPreference("Pps", "Form", "Disposition.ProduktionsauftragErstellen", "Kapazitaetsbelegung", "-1"));

                //Name-Value Paare hinzufügen, falls noch nicht vorhanden
                if (!parameters.Any(p => p.Name == "MitUnterbaugruppen"))
                    parameters.Add(new NamedParameter("MitUnterbaugruppen", mitUnterbaugruppen.ToString(), Renlarex.Shared.RealTimeData.Common.Enumerations.DataTypeSimple.Integer));

                // Missing entries are added first so that the assignments below find an item. For
                // example, when no Losgroesse is stored, the caller receives Losgroesse = "0".
                if (!parameters.Any(p => p.Name == "Losgroesse"))
                    parameters.Add(new NamedParameter("Losgroesse", losgroesse.ToString(), Renlarex.Shared.RealTimeData.Common.Enumerations.DataTypeSimple.Integer));

                if (!parameters.Any(p => p.Name == "Einlasten"))
                    parameters.Add(new NamedParameter("Einlasten", einlasten.ToString(), Renlarex.Shared.RealTimeData.Common.Enumerations.DataTypeSimple.Integer));

                if (!parameters.Any(p => p.Name == "Kapazitaetsbelegung"))
                    parameters.Add(new NamedParameter("Kapazitaetsbelegung", kapazitaetsbelegung.ToString(), Renlarex.Shared.RealTimeData.Common.Enumerations.DataTypeSimple.Integer));

                //Werte setzen
                parameters.TryGetItem("MitUnterbaugruppen").Value = mitUnterbaugruppen.ToString();
                // Entries the caller already sent are overwritten as well. After this call, all
                // four parameters carry the stored or default preference values.
                parameters.TryGetItem("Losgroesse").Value = losgroesse.ToString();
                parameters.TryGetItem("Einlasten").Value = einlasten.ToString();
                parameters.TryGetItem("Kapazitaetsbelegung").Value = kapazitaetsbelegung.ToString();

                cancel = false;
                cancelMessage = String.Empty;
                return parameters;
            }
            catch (Exception e)
            {
                cancel = true;
                cancelMessage = e.Message;
                return parameters;
            }
        }

        private NamedParameters HandleSetPreferences(NamedParameters parameters, ref bool cancel, ref String cancelMessage)
        {
            try
            {
                // Reads the four plain-named parameters, the same names HandleGetPreferences
                // produces and without the underscore prefix. It stores them as the user's
                // preferences under the same key path. Each value passes through ToInt16 before
                // saving, so the stored text is the short's own formatting.
                var mandant = OfficeLineConnectionInfo.GetConnectionInfo(Context).Mandant;
                //Beispiel Preferences setzen
                var mitUnterbaugruppen = ConversionHelper.ToInt16(parameters.TryGetItem("MitUnterbaugruppen").Value);
                var losgroesse = ConversionHelper.ToInt16(parameters.TryGetItem("Losgroesse").Value);
                var einlasten = ConversionHelper.ToInt16(parameters.TryGetItem("Einlasten").Value);
                var kapazitaetsbelegung = ConversionHelper.ToInt16(parameters.TryGetItem("Kapazitaetsbelegung").Value);

                mandant.Benutzer.SetPreference("Pps", "Form", "Disposition.ProduktionsauftragErstellen", "MitUnterbaugruppen", mitUnterbaugruppen.ToString());
                mandant.Benutzer.SetPreference("Pps", "Form", "Disposition.ProduktionsauftragErstellen", "Losgroesse", losgroesse.ToString());
                mandant.Benutzer.SetPreference("Pps", "Form", "Disposition.ProduktionsauftragErstellen", "SofortEinlasten", einlasten.ToString());
                mandant.Benutzer.SetPreference("Pps", "Form", "Disposition.ProduktionsauftragErstellen", "Kapazitaetsbelegung", kapazitaetsbelegung.ToString());

                cancel = false;
                cancelMessage = String.Empty;
                return parameters;
            }
            catch (Exception e)
            {
                cancel = true;
                cancelMessage = e.Message;
                return parameters;
            }
        }

        private NamedParameters HandleProduktionsauftragErstellen(NamedParameters parameters, ref bool cancel, ref String cancelMessage)
        {
            try
            {
                var failAppInfo = new ApplicationStateInfo();
                // When the licence check fails, it fills failAppInfo with the reasons, and their
                // summary becomes the exception text. The fixed German message is used only when
                // no reason was recorded.
                if (!SecurityHelper.LicenseValid(Mandant, DispoKonstanten.Security.SecurityApps.ProduktionsauftraegeErstellen, true, failAppInfo))
                {
                    if (failAppInfo.Any())
                        throw new ApplicationException(failAppInfo.GetDescriptionSummary());
                    else
                        throw new ApplicationException("Lizenzprüfung fehlgeschlagen.");
                }

                // The bag holds all inputs for the build engine: short values by key, plus one
                // integer under Fertigungsauftrag. The Terminierungsart entry comes from a mandant
                // property and not from the macro parameters.
                var parameterBag = new ParameterBag();

                //Variablen für die Preferences-Datei
                parameterBag.ShortValues["Terminierungsart"] = ConversionHelper.ToInt16(Mandant.PropertyManager.GetValue(250207814));

                #region Parameter lesen
                //Variablen die per Macro gesetzt werden
                parameterBag.ShortValues["MitUnterbaugruppen"] = ConversionHelper.ToInt16(parameters.TryGetItem("_MitUnterbaugruppen")?.Value);
                // Unlike the preference handlers, this path reads the underscore-prefixed names
                // (_MitUnterbaugruppen, _Losgroesse, _Einlasten, _Kapazitaetsbelegung). The
                // null-conditional passes null to ToInt16 for a missing item instead of failing on
                // the lookup here.
                parameterBag.ShortValues["Losgroesse"] = ConversionHelper.ToInt16(parameters.TryGetItem("_Losgroesse")?.Value);
                parameterBag.ShortValues["SofortEinlasten"] = ConversionHelper.ToInt16(parameters.TryGetItem("_Einlasten")?.Value);
                parameterBag.ShortValues["Kapazitaetsbelegung"] = ConversionHelper.ToInt16(parameters.TryGetItem("_Kapazitaetsbelegung")?.Value);

                parameterBag.ShortValues["FertigungsauftragModus"] = ConversionHelper.ToInt16(parameters.TryGetItem("_FertigungsauftragModus")?.Value);
                parameterBag.ShortValues["FertigungsauftragAendernModus"] = ConversionHelper.ToInt16(parameters.TryGetItem("_FertigungsauftragAendernModus")?.Value);
                // Fertigungsauftrag is read as a 32-bit integer, while every other input is a
                // short.
                parameterBag.IntegerValues["Fertigungsauftrag"] = ConversionHelper.ToInt32(parameters.TryGetItem("_Fertigungsauftrag")?.Value);

                #endregion

                var fertigungsauftragEngine = new FaBuildEngine();
                // The order is Init, then Prepare with the filled bag, then Execute. The engine is
                // given the application date and year from the macro context.
                fertigungsauftragEngine.Init(Mandant, Mandant.Id, Context.ApplicationDate, (short)Context.ApplicationYear);

                fertigungsauftragEngine.Prepare(parameterBag);

                fertigungsauftragEngine.Execute(0);

                // Engine errors are checked only after Execute. Any recorded error is turned into
                // an exception, so the catch below reports it as a cancel with the engine's error
                // summary.
                if (fertigungsauftragEngine.Errors.NumberOfErrors > 0)
                    throw new ApplicationException("Fertigungsauftrag erzeugen fehlgeschlagen. " + fertigungsauftragEngine.Errors.GetDescriptionSummary());

                // _AnzahlBelege is the number of results from the engine run.
                parameters.Add(new NamedParameter("_AnzahlBelege", fertigungsauftragEngine.DisponierenResults.Count.ToString(), Renlarex.Shared.RealTimeData.Common.Enumerations.DataTypeSimple.Integer));
                // The session id is taken from the first result only; later results do not change
                // it.
                var sessionId = fertigungsauftragEngine.DisponierenResults.Select(m => m.SessionId).FirstOrDefault();
                parameters.Add(new NamedParameter("_SessionId", sessionId.ToString(), Renlarex.Shared.RealTimeData.Common.Enumerations.DataTypeSimple.Integer));

                cancel = false;
                cancelMessage = String.Empty;

                return parameters;
            }
            catch (Exception e)
            {
                // A failure here returns the collection as it stands, so any output parameter
                // added before the exception stays in it.
                cancel = true;
                cancelMessage = e.Message;
                return parameters;
            }
        }
        #endregion
    }
}
