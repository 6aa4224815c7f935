/*
 * Connects to an OfficeLine DMS archive with the DMS credentials of the Mandant's data connection
 * and archives printed or given files for a Beleg. Each archived document is recorded as a
 * DocumentLink row keyed by source (VK 1, EK 2) and Beleg handle. For print processes the calls
 * run in this order: Connect; PrepareDruckProcessForPdfExport sets the PDF path and type mapping
 * of each print document; RegisterDocuments stores a registration id in its DmsConfig;
 * AddDocumentsToArchive adds the PDF under that registration and inserts the link. An existing
 * link for the Beleg makes the last three return early. SaveFiles registers and adds loose files
 * in one pass without that check.
 */
namespace belnetor.Sage100.Integration.Telrirel.Print.DMS {
  using System;
  using System.IO;
  using System.Linq;
  using System.Text;
  using belnetor.Sage100.Integration.Dms;
  using belnetor.Sage100.Integration.Data;
  using belnetor.Sage100.Integration.Print;
  using belnetor.Shared.Data;
  using NLog;
  using Renlarex.Core.Tools;
  using Renlarex.OfficeLine.DMS;
  using Renlarex.OfficeLine.Engine;
  using Renlarex.OfficeLine.Shared;
  using Renlarex.OfficeLine.Wawi.BelegEngine;
  using Renlarex.OfficeLine.Wawi.Tools;
  using Renlarex.Shared.DMS14;

  public class TelrirelDmsHelper : IDisposable {
    private static readonly Logger logger = LogManager.GetCurrentClassLogger();
    private readonly Mandant _man;

    /// <summary>
    /// Set by Connect and null until then; every archive call goes through it.
    /// </summary>
    private OfficeLineArchive _archive;

    private enum BelegSourceEnum {
      VK = 1,
      EK = 2
    }

    private const string olFeldEigenbelegKennung = "GENERAL.EigenbelegKennung";
    private const string olFeldBenutzer = "GENERAL.USER";

    private const string olDMSParameterDelimiter = "<#\\PARAMETER/#>";
    private const string olDMSParameterDelimiterName = "ParametersDelimiter";
    private const string olDmsPresetBelegTypItemName = "PresetBelegTyp";
    private const string olDMSRecentSearchCriteriaParameterName = "RecentSearchCriteria";

    /// <summary>
    /// Mandant
    /// </summary>
    /// <param name="man">Mandant</param>
    public TelrirelDmsHelper(Mandant man) {
      _man = man;
      try {
        // Any failure while reading the connection leaves dmsUser null, so ConnectionDefined is
        // false and Connect returns false instead of throwing.
        DataConnection con = ConnectionsManager.Instance.GetDataConnection(man.ConnectionName());
        dmsUser = con.DmsUser;
        dmsPassword = con.DmsPassword;
      } catch (Exception) { }
    }

    /// <summary>
    /// Mandant
    /// </summary>
    /// <param name="man">Mandant</param>
    public TelrirelDmsHelper(Mandant man, DataConnection dataConn) {
      _man = man;
      // As in the other constructor, failures are swallowed and leave the helper without
      // credentials.
      try {
        dmsUser = dataConn.DmsUser;
        dmsPassword = dataConn.DmsPassword;
      } catch (Exception) { }
    }

    public bool ConnectionDefined => !string.IsNullOrWhiteSpace(dmsUser);
    /// <summary>
    /// Connect can return true while this is false, because Connect only checks that an archive
    /// object came back, not IsConnected.
    /// </summary>
    public bool Connected => _archive != null && _archive.IsConnected;
    private readonly string dmsUser;
    private readonly string dmsPassword;

    public bool Connect() {
      if (!ConnectionDefined) return false;

      _archive = DMSArchivProvider.GetOfficeLineArchive(_man, dmsUser, dmsPassword);
      return _archive != null;
    }

    private string GetDmsParameters(Beleg beleg) {
      // Builds a ';'-separated list of @Name=value pairs, starting for example with
      // "@ID=42;@Belegbezeichnung=". Text values pass through ToSqlString, Mitarbeiternummer and
      // Buchungskreis are sent as '', and the Eigenbeleg flag is sent as 1.
      var dmsParams = new StringBuilder($"@ID={beleg.Handle}");
      dmsParams.Append(";@Belegbezeichnung=" + beleg.Bezeichnung.ToSqlString());
      dmsParams.Append(";@Belegnummer=" + beleg.BelegnummerFormatiert.ToSqlString());
      dmsParams.Append(";@Projektnummer=" + beleg.Projekt.Projektnummer.ToSqlString());
      dmsParams.Append($";@Vorgangsnummer={beleg.VorgangsHandle}");
      dmsParams.Append(";@Mitarbeiternummer=''");
      dmsParams.Append(";@Buchungskreis=''");
      dmsParams.Append(";@" + olFeldEigenbelegKennung + "=1");
      dmsParams.Append(";@" + olFeldBenutzer + "=" + _man.Benutzer.Name);
      return dmsParams.ToString();
    }

    private int GarritixSource(Erfassungsart erfassungsart) {
      // EK maps to 2 and every other Erfassungsart to 1; the same values are written into Source
      // of each DocumentLinkItem.
      return erfassungsart == Erfassungsart.EK ? (int)BelegSourceEnum.EK : (int)BelegSourceEnum.VK;
    }

    private string GetDoucmentLinkInformation(int belId, Erfassungsart erfassungsart) {
      var source = GarritixSource(erfassungsart);
      // For belId 42 in VK this yields "Source:=1;IntKey1:=42".
      return $"Source:={source};IntKey1:={belId}";
    }

    private bool DocumentLinkExists(Beleg beleg) {
      // Any stored link for this source and handle counts as archived, whatever document it points
      // to.
      return DocumentLinkData.LinkExists(_man, GarritixSource(beleg.Erfassungsart), beleg.Handle);
    }

    public string GetInboxDirectory() {
      // Reads through _archive, so Connect must have succeeded first.
      return _archive.Archive.Configuration.DocumentInboxDirectory;
    }


    public void PrepareDruckProcessForPdfExport(Beleg beleg, DruckProcess druckProcess) {
      if (druckProcess == null) return;
      // Once the Beleg has a link nothing is prepared, so no print document receives a PDF path or
      // type mapping.
      if (DocumentLinkExists(beleg)) return;

      foreach (DruckprozesseDruckbelege druckbeleg in druckProcess.Drueckbelege) {
        var dmsTypeMapping = DocumentTypeMappingData.GetTypeMapping(_man, DMSArchivProvider.GetArchiveConfigurationId(_man), beleg.Kennzeichen, druckbeleg.TAN);
        // Print documents with no type mapping for this archive configuration, Kennzeichen and TAN
        // get no PDF file name and are skipped by RegisterDocuments.
        if (dmsTypeMapping == null) continue;
        var caption = DruckData.ReportCaption(_man, beleg.Kennzeichen, beleg.Sprache, druckProcess.Variante, beleg.BelegnummerFormatiert, beleg.Erfassungsart);
        // Appends ".pdf" unless the caption already ends in exactly ".pdf".
        if (caption.Right(4) != ".pdf") caption += ".pdf";
        // The PDF is placed in the temp directory under the caption; AddDocumentsToArchive later
        // reads the file from this path.
        druckbeleg.ExportPdfFileName = Path.Combine(Path.GetTempPath(), caption);

        var dmsConfig = druckbeleg.GetDmsConfig();
        dmsConfig.DmsTypeMapping = dmsTypeMapping;
      }
    }

    public void SaveFiles(Beleg beleg, string[] files) {
      // Both checks throw rather than return, unlike a null or empty file list, which does
      // nothing.
      if (!ConnectionDefined) throw new OfficeLineException("DMS connection not defined!");
      if (!Connected) throw new InvalidOperationException("Archive is not Connected");
      if (files == null || !files.Any()) return;

      foreach (var file in files) {
        // Each file draws a new number from GetTan("PDFFileId"). It serves as the registration key
        // and, joined with the Beleg handle, as the reference; for example, handle 42 and id 1007
        // give "42.1007".
        var regId = _man.MainDevice.GetTan("PDFFileId", _man.Id);
        var regResult = _archive.Archive.RegisterDocument(
          regId.ToString(),
          beleg.Kennzeichen,
          beleg.BelegnummerFormatiert,
          "",
          GetDmsParameters(beleg),
          string.Format("{0}.{1}", beleg.Handle, regId),
          DocumentRegistration.CallingAction.InsertNewDocument
        );
        // A failed registration is logged and its file is skipped.
        if (regResult.ResultCode != ResultInformation.Code.OK) {
          if (regResult.ResultCode == ResultInformation.Code.FAIL) logger.Error($"Dms RegisterDocument Failed");
          if (regResult.ResultCode == ResultInformation.Code.FAIL) logger.Warn($"Dms RegisterDocument Warning: {regResult.WarningCodeValue}");
          if (regResult.ResultCode == ResultInformation.Code.ERROR) logger.Error("Dms RegisterDocument ErrorCode: " + regResult.FailureCode);
          if (regResult.ResultCode == ResultInformation.Code.EXCEPTION) logger.Error("Dms RegisterDocument FailureCode: " + regResult.FailureCode + ". Exception: " + regResult.Exception.Message);
          continue;
        }

        // Adds the file through the registration looked up by regId.
        var docRegistration = _archive.Archive.DocumentRegistrations[regId.ToString()];
        var result = docRegistration.AddDocumentToArchiv(file, DocumentRegistration.CallingAction.InsertNewDocument);
        // A failed add is neither logged nor linked; only a successful add inserts a DocumentLink
        // row.
        if (result.ResultCode == ResultInformation.Code.OK) {
          var dokLinkItem = new DocumentLinkItem {
            Source = beleg.Erfassungsart == Erfassungsart.EK ? (int)BelegSourceEnum.EK : (int)BelegSourceEnum.VK,
            Mandant = _man.Id,
            DmsID = _archive.Archive.Configuration.DmsID,
            IntKey1 = beleg.Handle,
            DMSDocumentId = result.ResultDocument.DmsID
          };
          DocumentLinkData.Insert(_man, dokLinkItem);
        }
      }
    }

    public void RegisterDocuments(Beleg beleg, DruckProcess druckProcess) {
      if (!ConnectionDefined) throw new OfficeLineException("DMS connection not defined!");
      if (!Connected) throw new InvalidOperationException("Archive is not Connected");
      if (druckProcess == null) return;
      if (DocumentLinkExists(beleg)) return;

      foreach (DruckprozesseDruckbelege druckbeleg in druckProcess.Drueckbelege) {
        var dmsConfig = druckbeleg.GetDmsConfig();
        // Only print documents already mapped by PrepareDruckProcessForPdfExport are registered,
        // and the mapping's ErpDocumentType is used as the document type instead of Kennzeichen.
        if (dmsConfig.DmsTypeMapping == null) continue;

        var regId = _man.MainDevice.GetTan("PDFFileId", _man.Id);
        var regResult = _archive.Archive.RegisterDocument(
          regId.ToString(), dmsConfig.DmsTypeMapping.ErpDocumentType, beleg.BelegnummerFormatiert, "",
          GetDmsParameters(beleg),
          string.Format("{0}.{1}", beleg.Handle, regId),
          DocumentRegistration.CallingAction.InsertNewDocument
        );
        if (regResult.ResultCode == ResultInformation.Code.OK) {
          // The id is stored only on success, so a failed registration leaves
          // DmsArchiveRegistrationId empty and AddDocumentsToArchive skips that document.
          dmsConfig.DmsArchiveRegistrationId = regId.ToString();
        }
        else {
          if (regResult.ResultCode == ResultInformation.Code.FAIL) logger.Error($"Dms RegisterDocument Failed");
          if (regResult.ResultCode == ResultInformation.Code.FAIL) logger.Warn($"Dms RegisterDocument Warning: {regResult.WarningCodeValue}");
          if (regResult.ResultCode == ResultInformation.Code.ERROR) logger.Error("Dms RegisterDocument ErrorCode: " + regResult.FailureCode);
          if (regResult.ResultCode == ResultInformation.Code.EXCEPTION) logger.Error("Dms RegisterDocument FailureCode: " + regResult.FailureCode + ". Exception: " + regResult.Exception.Message);
        }
      }
    }

    public void AddDocumentsToArchive(Beleg beleg, DruckProcess druckProcess) {
      if (!ConnectionDefined) throw new OfficeLineException("DMS connection not defined!");
      if (!Connected) throw new InvalidOperationException("Archive is not Connected");
      if (DocumentLinkExists(beleg)) return;

      // Sets the archive configuration's background image use to Trennseite before any file is
      // added.
      _archive.Archive.Configuration.BackgroundImageUseSetting = ArchiveConfiguration.BackgroundImageUse.Trennseite;

      foreach (DruckprozesseDruckbelege druckbeleg in druckProcess.Drueckbelege.Where(b => !string.IsNullOrWhiteSpace(b.GetDmsConfig().DmsArchiveRegistrationId))) {
        // The registration is looked up in this helper's connected archive, so RegisterDocuments
        // must have run on the same instance first.
        var regResult = _archive.Archive.DocumentRegistrations[druckbeleg.GetDmsConfig().DmsArchiveRegistrationId];
        var result = regResult.AddDocumentToArchiv(druckbeleg.ExportPdfFileName, DocumentRegistration.CallingAction.InsertNewDocument);
        // Each successful add inserts its own link, so a process with several PDFs yields several
        // links; after the first one, DocumentLinkExists is true for later calls.
        if (result.ResultCode == ResultInformation.Code.OK) {
          var dokLinkItem = new DocumentLinkItem {
            Source = beleg.Erfassungsart == Erfassungsart.EK ? (int)BelegSourceEnum.EK : (int)BelegSourceEnum.VK,
            Mandant = _man.Id,
            DmsID = _archive.Archive.Configuration.DmsID,
            IntKey1 = beleg.Handle,
            DMSDocumentId = result.ResultDocument.DmsID
          };
          DocumentLinkData.Insert(_man, dokLinkItem);
        }
      }
    }

    #region IDisposable Member

    public void Dispose() {
      // Closes the archive only when it is connected, then disposes it; when Connect never created
      // an archive, both steps do nothing.
      if (_archive != null && _archive.IsConnected) _archive.CloseArchiv();
      _archive?.Dispose();
    }

    #endregion
  }
}
