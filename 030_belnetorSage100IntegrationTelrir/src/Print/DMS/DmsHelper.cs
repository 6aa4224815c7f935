/*
 * Wraps TelrirelDmsHelper for one Beleg: the constructor loads the Beleg by id and connects to the
 * archive. PrepareDruckProcessForPdfExport must run before BelegToArchiv, because it sets the PDF
 * paths and type mappings that BelegToArchiv registers and archives. The state of each print
 * document travels in a DmsConfig kept in that document's ParameterBag.
 */
namespace belnetor.Sage100.Integration.Telrirel.Print.DMS {
  using System;
  using Renlarex.OfficeLine.Engine;
  using Renlarex.OfficeLine.Shared;
  using Renlarex.OfficeLine.Wawi.BelegEngine;
  using Renlarex.OfficeLine.Wawi.Tools;
  using belnetor.Sage100.Integration.Print;

  /// <summary>
  /// Adaptor for TelrirelDmsHelper to handle TELRIREL's Beleg objects
  /// </summary>
  public class DmsHelperTelrirelBeleg : IDisposable {
    public TelrirelDmsHelper DmsHelper;
    private readonly Beleg _telrirelBeleg;
    private readonly Mandant _mandant;

    public DmsHelperTelrirelBeleg(Mandant mandant, int belId, Erfassungsart erfassungsart) {
      DmsHelper = new TelrirelDmsHelper(mandant);
      _mandant = mandant;
      _telrirelBeleg = new Beleg(_mandant, erfassungsart);
      // A failed load throws with the Beleg's error summary before any connection is tried; a
      // failed Connect is not reported, and both public methods then return without action.
      if (!_telrirelBeleg.Load(belId)) throw new OfficeLineException(_telrirelBeleg.Errors.GetDescriptionSummary());

      DmsHelper.Connect();
    }

    public void PrepareDruckProcessForPdfExport(DruckProcess druckProcess) {
      if (!DmsHelper.Connected) return;
      DmsHelper.PrepareDruckProcessForPdfExport(_telrirelBeleg, druckProcess);
    }

    public void BelegToArchiv(DruckProcess druckProcess) {
      if (!DmsHelper.Connected) return;
      DmsHelper.RegisterDocuments(_telrirelBeleg, druckProcess);
      DmsHelper.AddDocumentsToArchive(_telrirelBeleg, druckProcess);
    }

    #region IDisposable Member

    public void Dispose() {
      DmsHelper?.Dispose();
    }

    #endregion
  }

  #region DmsHelper Extensions

  internal class DmsConfig {
    public DmsConfig() { }
    public Dms.DocumentTypeMappingItem DmsTypeMapping { get; set; }
    public string DmsArchiveRegistrationId { get; set; }
  }

  internal static class DruckBelegExtensions {
    public static DmsConfig GetDmsConfig(this DruckprozesseDruckbelege druckBelegItem) {
      // Creates the DmsConfig on first access and returns the stored object afterwards, so values
      // set in one step are read by later steps for the same print document.
      if (!druckBelegItem.ParameterBag.ExistParameter("DmsConfig")) druckBelegItem.ParameterBag.ObjectValues["DmsConfig"] = new DmsConfig();
      return (DmsConfig)druckBelegItem.ParameterBag.ObjectValues["DmsConfig"];
    }
  }

  #endregion
}
