namespace belnetor.Sage100.Integration.Telrirel.Print.DMS {
  using Renlarex.Core.Tools;
  using Renlarex.OfficeLine.Engine;
  using Renlarex.OfficeLine.Wawi.Tools;

  /// <summary>
  /// Captions of printed documents (the first commit calls DruckData.ReportCaption but holds no DruckData).
  /// </summary>
  internal static class DruckData {
    /// <summary>
    /// "Bezeichnung of the document type" (translated into the document's language) + " " + document number; the
    /// print variant, when given, follows the type name, e.g. "Rechnung Kopie 1001".
    /// </summary>
    public static string ReportCaption(Mandant man, string kennzeichen, string sprache, string variante, string belegnummer, Erfassungsart erfassungsart) {
      var table = erfassungsart == Erfassungsart.Einkauf ? "KHKEKBelegarten" : "KHKVKBelegarten";
      var bezeichnung = man.MainDevice.Lookup.GetString("Bezeichnung", table, "Kennzeichen = " + SqlStrings.ToSqlString(kennzeichen));
      if (string.IsNullOrWhiteSpace(bezeichnung)) bezeichnung = kennzeichen;
      bezeichnung = man.TranslationService.GetTranslation(sprache, bezeichnung);
      if (!string.IsNullOrWhiteSpace(variante)) bezeichnung += " " + variante;
      return bezeichnung + " " + belegnummer;
    }
  }
}
