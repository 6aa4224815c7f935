namespace belnetor.Sage100.Pelriro.Zahlungsavis.RealTimeData
{
  using System;

  using Renlarex.OfficeLine.Engine;
  using Renlarex.OfficeLine.Shared;

  using belnetor.Sage100.Integration;
  using belnetor.Sage100.Integration.Logging;

  /// <summary>
  /// Diese Klasse wird immer benötigt! 
  /// Diese Standardklasse greift in den verschiedenen Funktionen
  /// der Rechteverwaltung ein.
  /// </summary>
  public class AppLibrarySecurity : AppLibraryExecuteBase
  {
    /// <summary>
    /// Implementierung der Rechtevergabe.
    /// </summary>
    /// <returns>Gibt bei Fehler den Fehlertext zurück.</returns>
    protected override string Execute()
    {
      try
      {
        // Switch der FunctionName
        switch (this.FunctionName)
        {
          // Kontrolle der Lizenz und ggf. ändern
          case "SecurityLicenseEdit":
            LicenseEdit(base.Mandant);
            break;
        }
        // An empty string means success; any other FunctionName also falls through to here and
        // returns success.
        return string.Empty;
      }
      catch (Exception fehler)
      {
        // The exception message goes back to the suite as the error text.
        return fehler.Message;
      }
    }

    private void LicenseEdit(Renlarex.OfficeLine.Engine.Mandant mandant)
    {
      TraceLog.LogVerbose("AppLibrarySecurity.SecurityLicenseEdit BEGIN");

      try
      {
        Renlarex.OfficeLine.Shared.ApplicationStateInfo asi = new ApplicationStateInfo();

        Security.LicenseEdit(
          mandant,
          Constants.Security.ZahlungsavisAppId,
          Constants.Security.ZahlungsavisAppName,
          Constants.Security.ZahlungsavisRevision,
          Constants.Security.SUPPORTS_CLIENT,
          Constants.Security.SUPPORTS_LIGHT,
          asi);

        // The licence check reports problems by filling asi rather than throwing.
        if (asi.Count > 0)
        {
          string message = string.Empty;
          asi.ForEach(p =>
          {
            // One description per line, each ending in a newline, so the text ends with a trailing
            // newline.
            message = message + p.Description + "\n";
          });
          TraceLog.LogError(message);
          // This exception is caught by the handler below, so it is only logged and never reaches
          // Execute.
          throw new Exception(message);
        }
      }
      catch (Exception e)
      {
        TraceLog.LogException(e);
      }
    }
  }
}
