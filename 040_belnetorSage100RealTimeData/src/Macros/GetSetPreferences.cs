/*
 * Reads or writes per-user form preferences for a macro call, chosen by the "_Method" parameter
 * value "Lesen" or "Schreiben". Execute resolves the method and an optional form-name parameter,
 * then hands the same parameter collection to GetPreferences or SetPreferences. Both scan the
 * collection for keys beginning "_Preference" and use the rest of the key as the preference name
 * under the fixed "Wawi"/"Form" scope. Errors are caught and reported through the cancel flag and
 * message rather than thrown, and Execute returns the possibly modified collection on every path.
 */
using Renlarex.Shared.RealTimeData.Common;
using Renlarex.Shared.RealTimeData.Common.Enumerations;
using Renlarex.Core.Data;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using System.Collections.Generic;
using System.Linq;
using System;

namespace belnetor.Sage100.RealTimeData.Macros
{
    public class GetSetPreferences : MacroProcessBase
    {
        /// <summary>
        /// MethodName already carries its underscore; the other two get "_" prepended at lookup,
        /// giving "_Preference" and "_FormName".
        /// </summary>
        private string MethodName { get; } = "_Method";
        private string PreferenceName { get; } = "Preference";
        private string PreferenceFormName { get; } = "FormName";
        
        protected override string Name
        {
            get
            {
                return this.GetType().Name;
            }
        }

        protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            try
            {
                // First throws when no "_Method" parameter exists, and the catch below turns that
                // into a cancel with the exception message. Any value other than the two cases
                // falls through, leaving the parameters untouched and cancel false.
                string Method = ConversionHelper.ToString(parameters.First(p => p.KeyValue == this.MethodName).Value);
                string FormName = ConversionHelper.ToString(parameters.FirstOrDefault(p => p.KeyValue == "_" + this.PreferenceFormName)?.Value);
                cancel = false;
                cancelMessage = string.Empty;
                switch (Method)
                {
                    case "Lesen": this.GetPreferences(parameters, FormName, ref cancel, ref cancelMessage); break;
                    case "Schreiben": this.SetPreferences(parameters, FormName, ref cancel, ref cancelMessage); break;
                }
                
                return parameters;
            }
            catch (Exception ex)
            {
                cancel = true;
                cancelMessage = ex.Message;
                return parameters;
            }
        }

        private void GetPreferences(NamedParameters parameters, string formName, ref bool cancel, ref string cancelMessage)
        {
            try
            {
                // Both reading and writing cut the form name to its first 50 characters, so a
                // given form name maps to the same stored key either way.
                if (formName.Length > 50) formName = formName.Substring(0, 50);
                // The length check still admits the bare key "_Preference" (11 characters against
                // 10), but it yields an empty name and is skipped below. ToList snapshots the
                // matches, so the Add and Remove calls inside the loop don't alter the sequence
                // being walked.
                parameters.Where(p => p.KeyValue.Length > this.PreferenceName.Length && p.KeyValue.StartsWith("_" + this.PreferenceName)).ToList().ForEach(par =>
                {
                    // Example: the key "_PreferenceWidth" gives prefName "Width".
                    string prefName = par.KeyValue.Substring(("_" + this.PreferenceName).Length);
                    if (!string.IsNullOrWhiteSpace(prefName))
                    {
                        // The read value is stored twice: on the matching parameter itself, and on
                        // a text parameter named "_" plus the preference name (e.g. "_Width"),
                        // which replaces any earlier one.
                        string value = this.Mandant.Benutzer.GetPreference("Wawi", "Form", formName, prefName, "");
                        par.Value = value;
                        if (parameters.Any(p => p.Name == "_" + prefName)) parameters.Remove(parameters.FirstOrDefault(p => p.Name == "_" + prefName));
                        NamedParameter newpar = new NamedParameter("_" + prefName, value, DataTypeSimple.Text);
                        parameters.Add(newpar);
                    }
                });
            }
            catch (Exception ex)
            {
                // Failures here set cancel through the ref parameters, and Execute passes them
                // back to its caller unchanged.
                cancel = true;
                cancelMessage = ex.Message;
                return;
            }
        }

        private void SetPreferences(NamedParameters parameters, string formName, ref bool cancel, ref string cancelMessage)
        {
            try
            {
                if (formName.Length > 50) formName = formName.Substring(0, 50);
                parameters.Where(p => p.KeyValue.Length > this.PreferenceName.Length && p.KeyValue.StartsWith("_" + this.PreferenceName)).ToList().ForEach(par =>
                {
                    string prefName = par.KeyValue.Substring(("_" + this.PreferenceName).Length);
                    // The current value of the matching parameter is written as-is; no conversion
                    // is applied.
                    string prefValue = par.Value;
                    if (!string.IsNullOrWhiteSpace(prefName))
                        this.Mandant.Benutzer.SetPreference("Wawi", "Form", formName, prefName, prefValue);
                });
            }
            catch (Exception ex)
            {
                cancel = true;
                cancelMessage = ex.Message;
                return;
            }
        }

        protected override void Prepare()
        {
        }
    }
}
