/*
 * Reads or writes two per-user preferences, a table name and a key, stored under
 * Wawi/Form/selMutationsprotokoll; the _Parameter1 parameter chooses which. Reading appends them
 * as _Tabelle and _Primaerschluessel to the same parameter collection that is returned. Writing
 * takes them from the TabelleVon and pSchluessel parameters.
 */
using System;
using System.Linq;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Allgemein;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.Shared.RealTimeData.Common;

namespace belnetor.Sage100.Wawi.Mutation.RealTimeData.MacroProcesses
{
    public class MacroProcessGetSetInformationen : MacroProcessBase
    {
        protected override string Name => "MacroProcessGetSetInformationen";

        protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            cancel = false;
            cancelMessage = string.Empty;

            try
            {
                // First throws if _Parameter1 is absent, and the outer catch then sets cancel with
                // the exception's message. Values other than Lesen and Schreiben leave the
                // parameters unchanged.
                var methode = ConversionHelper.ToString(parameters.First(p => p.KeyValue == "_Parameter1").Value);

                switch (methode)
                {
                    case "Lesen":
                        // The trailing empty string is the fallback returned when no preference is
                        // stored.
                        parameters.Add(new NamedParameter("_Tabelle", this.Mandant.Benutzer.GetPreference("Wawi", "Form", "selMutationsprotokoll", "Tabelle", "")));
                        parameters.Add(new NamedParameter("_Primaerschluessel", this.Mandant.Benutzer.GetPreference("Wawi", "Form", "selMutationsprotokoll", "pSchluessel", "")));
                        break;
                    case "Schreiben":
                        this.SetPreferences(parameters, ref cancel, ref cancelMessage);
                        break;
                }

                // Cancel is reset after the switch, so only an exception reaching the catch below
                // reports cancellation to the caller.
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

        private void SetPreferences(NamedParameters parameters,
            ref bool cancel, ref string cancelMessage)
        {
            var tabelle = string.Empty;
            var pSchluessel = string.Empty;
            try
            {
                // If either key is missing, First throws before anything is written, so neither
                // preference changes. The error is only logged and is not reported through cancel.
                tabelle = parameters.First(p => p.KeyValue == "TabelleVon").Value;
                pSchluessel = parameters.First(p => p.KeyValue == "pSchluessel").Value;

                this.Mandant.Benutzer.SetPreference("Wawi", "Form", "selMutationsprotokoll", "Tabelle", tabelle);
                this.Mandant.Benutzer.SetPreference("Wawi", "Form", "selMutationsprotokoll", "pSchluessel", pSchluessel);
            }
            catch (Exception ex)
            {
                Integration.Logging.TraceLog.Logger.Error("Fehler beim Schreiben der Präferenzen für das Selektions-Element selKontokorren. Der Fehler lautet: " + ex.Message);
            }
        }

        protected override void Prepare()
        {
        }
    }
}
