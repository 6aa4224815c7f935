using System;
using System.Collections.Generic;
using System.Linq;
using Renlarex.OfficeLine.Engine;
using Renlarex.Shared.RealTimeData.Common;
using Renlarex.OfficeLine.Shared.RealTimeData;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.Shared.RealTimeData.Common.Enumerations;
using Renlarex.Core.Data;
using Renlarex.Core.Tools;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Logging;

namespace belnetor.Sage100.Wawi.Etikettierung.RealTimeData.MacrosProcessess
{
  /// <summary>
  /// Macro process that reads or writes per-user form preferences, stored under module "Wawi",
  /// category "Form" and the form name as group.
  /// </summary>
  public class GetSetPreferences : MacroProcessBase
  {
    #region Constant
    private string methodName = "_Method";
    private string preferenceName = "Preference";
    private string preferenceFormName = "FormName";

    #endregion Constant

    #region Public Methods

    protected override string Name
    {
      get { return this.GetType().Name; }
    }
    
    protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
    {
      string method = string.Empty;
      string preferenceForm = string.Empty;
      try
      {
        // First throws if no "_Method" parameter is present; the catch below then cancels the
        // macro with that message.
        method = ConversionHelper.ToString(parameters.First(p => p.KeyValue == methodName).Value);
        // The form name is optional; a missing "_FormName" parameter yields an empty group name.
        var formParam = parameters.FirstOrDefault(p => p.KeyValue == ("_" + preferenceFormName));
        preferenceForm = ConversionHelper.ToString(formParam?.Value);
        // Any method other than "Lesen" or "Schreiben" does nothing and still returns success.
        switch (method)
        {
          case "Lesen":
            GetPreferences(parameters, preferenceForm, ref cancel, ref cancelMessage);
            break;
          case "Schreiben":
            SetPreferences(parameters, preferenceForm, ref cancel, ref cancelMessage);
            break;
          default:
            break;
        }
        // Read and write log and rethrow their own exceptions, so a failure inside them reaches the
        // catch below as a cancel.
        cancel = false;
        cancelMessage = string.Empty;
        return parameters;
      }
      catch (Exception ex)
      {
        TraceLog.LogError($"Fehler beim Lesen/Schreiben der Präferenzen für das Selektions-Element '{preferenceForm}'. {ex.Message}");
        cancel = true;
        cancelMessage = ex.Message;
        return parameters;
      }
    }
    #endregion

    #region Private Methods

    /// <summary>
    /// Lesen der Benutzer-Präferenzen <br />
    /// Präferenzen (Name) werden in Parameter '_Name-der-Präferenz' erwartet <br />
    /// Wenn der Name der Präferenz (Parameter) in den Parametern existiert, wird der Wert ausgelesen, <br />
    /// der Parameter (mit vorgängigem Unterstrich '_') aus den Parametern entfernt und <br />
    /// mit dem Präferenz-Wert wieder angelegt.
    /// </summary>
    /// <param name="parameters"></param>
    /// <param name="formName"></param>
    /// <param name="cancel"></param>
    /// <param name="cancelMessage"></param>
    void GetPreferences(NamedParameters parameters, string formName, ref bool cancel, ref string cancelMessage)
    {
      try
      {
        // gefundenen Präferenz-Parameter einzeln ... den Wert der Präferenz nachladen in den Präferenz-Parameter
        parameters.Where(p => (p.KeyValue.Length > preferenceName.Length) && p.KeyValue.StartsWith("_" + preferenceName)).ToList().ForEach(par =>
        {
          // "_PreferenceColor" yields the key "Color"; the length check above ensures the suffix
          // is not empty.
          string prefName = par.KeyValue.Substring(1 + preferenceName.Length); // remove "_Preference"
          if (!string.IsNullOrWhiteSpace(prefName))
          {
            // An unset preference comes back as the empty default.
            string preferenceValue = this.Mandant.Benutzer.GetPreference("Wawi", "Form", formName, prefName, "");
            par.Value = preferenceValue;
            // und premäre Parameter-Enitity setzen
            if (parameters.Any(p => p.Name == "_" + prefName)) parameters.Remove(parameters.FirstOrDefault(p => p.Name == "_" + prefName));
            NamedParameter param = new NamedParameter("_" + prefName, preferenceValue, DataTypeSimple.Text);
            parameters.Add(param);
          }
        });
      }
      catch (Exception ex)
      {
        TraceLog.LogError($"Fehler beim Lesen der Präferenzen für das Selektions-Element '{formName}'. {ex.Message}");
        throw;
      }
    }

    /// <summary>
    /// Schreiben der Benutzer-Präferenzen <br />
    /// Präferenzen (Name)  werden in Parameter '_Name-der-Präferenz' erwartet <br />
    /// Ablageformat: Modul = Wawi; Kategorie = Form; Gruppe = formName <br />
    /// </summary>
    /// <param name="parameters"></param>
    /// <param name="formName"></param>
    /// <param name="cancel"></param>
    /// <param name="cancelMessage"></param>
    void SetPreferences(NamedParameters parameters, string formName, ref bool cancel, ref string cancelMessage)
    {
      try
      {
        parameters.Where(p => (p.KeyValue.Length > preferenceName.Length) && p.KeyValue.StartsWith("_" + preferenceName)).ToList().ForEach(par =>
        {
          // The key is derived the same way as in GetPreferences, so a written value is read back
          // under the same name.
          string key = par.KeyValue.Substring(1 + preferenceName.Length); // remove "_Preference"
          string value = par.Value;
          if (!string.IsNullOrWhiteSpace(key))
          {
            this.Mandant.Benutzer.SetPreference("Wawi", "Form", formName, key, value);
          }
        });
      }
      catch (Exception ex)
      {
        TraceLog.LogError($"Fehler beim Schreiben der Präferenzen für das Selektions-Element '{formName}'. {ex.Message}");
        throw;
      }
    }

    protected override void Prepare()
    {

    }
    #endregion Private Methods

  }

}
