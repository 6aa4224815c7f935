/*
 * Reads or writes per-user form preferences for one selection form, depending on the "_Method"
 * parameter. Execute picks the form from "_FormName" and sends the same parameter collection to
 * GetPreferences for "Lesen" or to SetPreferences for "Schreiben". Both helpers handle every
 * parameter whose key starts with "_Preference" and treat the rest of the key as the preference
 * name. Reading changes the collection in place, and the collection is returned to the caller. Any
 * exception from either helper is logged there, rethrown, and turned into a cancel with the
 * exception text by Execute.
 */
namespace belnetor.Sage100.Wawi.RENROZO.Chargen.RealTimeData.Macros.Auswertungen
{
    using System;
    using System.Linq;
    using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
    using Renlarex.Shared.RealTimeData.Common;
    using Renlarex.Core.Tools;

    public class GetSetPreferences : MacroProcessBase
    {
        #region Properties---------------------------------------

        protected override string Name => this.GetType().Name;
        /// <summary>
        /// Parameter keys are built from these names: methodName already carries its underscore
        /// ("_Method"), while preferenceName and preferenceFormName get one prefixed
        /// ("_Preference…", "_FormName").
        /// </summary>
        private string methodName = "_Method";
        private string preferenceName = "Preference";
        private string preferenceFormName = "FormName";

        #endregion Properties

        #region Methods------------------------------------------

        protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
           // Declared outside the try so the catch block can still name the form in its log entry.
           string method = string.Empty;
           string formName = string.Empty;

            try
            {
                // First, unlike FirstOrDefault, throws when no "_Method" parameter exists, so a
                // call without it ends in the catch below and is cancelled.
                method = ConversionHelper.ToString(parameters.First(p => p.KeyValue == this.methodName).Value);
                formName = ConversionHelper.ToString(parameters.FirstOrDefault(p => p.KeyValue == $"_{this.preferenceFormName}")?.Value);
                // Any value other than "Lesen" or "Schreiben" matches no case, so the parameters
                // come back unchanged and the call is not cancelled.
                switch (method)
                {
                    case "Lesen":
                        this.GetPreferences(parameters, formName, ref cancel, ref cancelMessage);
                        break;
                    case "Schreiben":
                        this.SetPreferences(parameters, formName, ref cancel, ref cancelMessage);
                        break;
                }

                // Reached only when neither helper threw, because both helpers rethrow after
                // logging.
                cancel = false;
                cancelMessage = string.Empty;
                return parameters;
            }
            catch (Exception ex)
            {
                Integration.Logging.TraceLog.LogError($"Fehler beim Lesen/Schreiben der Präferenzen für das Selektions-Element '{formName}'. {ex.Message}");
                cancel = true;
                cancelMessage = ex.Message;
                return parameters;
            }
        }

        /// <summary>
        /// Fills each "_Preference&lt;Name&gt;" parameter with the stored preference value and also
        /// exposes that value as a separate "_&lt;Name&gt;" string parameter, replacing an earlier
        /// one with the same name.
        /// </summary>
        private void GetPreferences(NamedParameters parameters, string formName, ref bool cancel, ref string cancelMessage)
        {
            try
            {
               //alle Parameter, die mit namens Preference beginnen
               parameters.Where(p => p.KeyValue.Length > this.preferenceName.Length && p.KeyValue.StartsWith($"_{this.preferenceName}")).ToList().ForEach(par =>
                {
                    // Strips the prefix, so "_PreferenceSpalte" yields "Spalte"; a key that is
                    // only "_Preference" yields an empty name and is skipped by the check below.
                    string prefName = par.KeyValue.Substring($"_{this.preferenceName}".Length);
                    if (!string.IsNullOrWhiteSpace(prefName))
                    {
                         // Preferences belong to the current user of the Mandant and are scoped by
                         // "Wawi", "Form" and the form name, so the same name can hold different
                         // values on different forms.
                         string prefVal = this.Mandant.Benutzer.GetPreference("Wawi", "Form", formName, prefName, "");
                         par.Value = prefVal;

                         //Den Parameter aus den _Parameter entfernen falls schon vorhanden
                        if (parameters.Any(p => p.Name == $"_{prefName}"))
                             parameters.Remove(parameters.FirstOrDefault(p => p.Name == $"_{prefName}"));

                        // The new parameter is added while the outer ForEach runs, which works
                        // because ForEach walks the list copied by ToList and not the live
                        // collection.
                        NamedParameter np = new NamedParameter($"_{prefName}", prefVal, Renlarex.Shared.RealTimeData.Common.Enumerations.DataTypeSimple.String);
                        parameters.Add(np);
                    }
                });
            }
            catch (Exception ex)
            {
                Integration.Logging.TraceLog.LogError($"Fehler beim Lesen der Präferenzen für das Selektions-Element '{formName}'. {ex.Message}");
                throw;
            }
        }

        /// <summary>
        /// Stores the current value of each "_Preference&lt;Name&gt;" parameter under &lt;Name&gt;
        /// for this form, in the same scope GetPreferences reads from, so a later read returns what
        /// was written here.
        /// </summary>
        private void SetPreferences(NamedParameters parameters, string formName, ref bool cancel, ref string cancelMessage)
        {
            try
            {
               // alle Parameter, die mit namens Preference beginnen
               parameters.Where(p => p.KeyValue.Length > this.preferenceName.Length && p.KeyValue.StartsWith($"_{this.preferenceName}")).ToList().ForEach(par =>
                {
                    string prefName = par.KeyValue.Substring($"_{this.preferenceName}".Length);
                    string prefVal = par.Value;

                    if (!string.IsNullOrWhiteSpace(prefName))
                    {
                        // setze die Präferenz
                        this.Mandant.Benutzer.SetPreference("Wawi", "Form", formName, prefName, prefVal);
                    } 
                });

            }
            catch (Exception ex)
            {
                Integration.Logging.TraceLog.LogError($"Fehler beim Schreiben der Präferenzen für das Selektions-Element '{formName}'. {ex.Message}");
                throw;
            }
        }

        protected override void Prepare()
        {
        }

        #endregion Methods
    }
}
