/*
 * Collects the extra files that go with a sales or purchase Beleg when it is printed or emailed,
 * and stages copies of them in a temp folder. PrepareDocuments walks every document configuration
 * for the requested mode. Depending on the origin type, it gathers file paths from collection
 * folders (Sammelmappen, through ErwDruckBelegeDocumentData) or by matching files in a configured
 * directory against a placeholder pattern. Placeholders such as {Belegnummer}, {Artikelnummer},
 * {Charge} or {Version} are filled from the Beleg, its positions, articles, batches and addresses.
 * Every path found goes through AddDocuments, which copies the file and appends an entry to
 * druckBeleg.Dokumente; a missing required document appends a line to druckBeleg.WarnungText
 * instead.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;
using belnetor.Sage100.Integration.Telrirel;
using belnetor.Sage100.Integration.Print;
using belnetor.Shared.Data;
using ArtikelItem = Renlarex.OfficeLine.Data.Entities.Main.ArtikelItem;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Data.Entities.Main;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Wawi.BelegEngine;

namespace belnetor.Sage100.Wawi.ErwDruck.Helper
{
  public static class ErwDruckDocumentHelper
  {
    #region Fields
    /// <summary>
    /// Warning format strings appended to WarnungText: {0} is the mode prefix from
    /// GetDocumentHerkunftText, {1} the position number, {2} the article number and {3} the batch.
    /// Each ends in a newline, so several warnings stack as separate lines.
    /// </summary>
    private const string WarnungBeleg = "{0}Es konnte kein Dokument für den Beleg ermittelt werden.\n";
    private const string WarnungPosition = "{0}Es konnte kein Dokument für Position {1} Aritkelnummer: {2} ermittelt werden.\n";
    private const string WarnungPositionCharge = "{0}Es konnte kein Chargendokument für Position {1} Aritkelnummer: {2} Charge: {3} ermittelt werden\n";
    #endregion

    #region Methods

    /// <summary>
    /// For each configuration whose Modus equals dokumentModus, collects files, stages them into
    /// druckBeleg.Dokumente and records warnings. Results accumulate on druckBeleg, so a call for
    /// Druck followed by one for Email fills both into the same list and the same warning text.
    /// </summary>
    public static void PrepareDocuments(Mandant mandant, ErwDruckBelege druckBeleg, DokumentModus dokumentModus)
    {
      // Reassigned for each position, batch or configuration; it only carries the current set of
      // paths into AddDocuments.
      List<string> sourceDocs = new List<string>();
      foreach (ErwDruckDataDocumentConfig docConfig in druckBeleg.ErwDruckDataConfig.DocumentConfig.Where(p => p.Modus == dokumentModus))
      {
        // Position filter shared by the position-based cases: this mandant, this Beleg's ID and
        // PosType 1. The batch cases build a second filter per position.
        QueryParameterList dataParameterList = new QueryParameterList();
        dataParameterList.AddClauseParameter(new ClauseParameter("Mandant", mandant.Id));
        dataParameterList.AddClauseParameter(new ClauseParameter("BelID", druckBeleg.BelID));
        dataParameterList.AddClauseParameter(new ClauseParameter("PosType", 1));

        switch (docConfig.Herkunftstyp)
        {
          // Article collection folder: for each position, asks the data layer for the article's
          // documents, fills the article placeholders and stages the result. An empty result adds
          // no warning.
          case DokumentHerkunftstyp.Artikelsammelmappe:
            // Any Erfassungsart other than Verkauf is read from the purchase (EK) tables.
            if (druckBeleg.Erfassungsart == ErfassungsArtKonstanten.Verkauf)
            {
              VKBelegePositionenSet pos = mandant.MainDevice.Entities.VKBelegePositionen.GetList(dataParameterList);
              foreach (VKBelegePositionenItem vkbp in pos)
              {
                ArtikelItem artikelItem = mandant.MainDevice.Entities.Artikel.GetItem(vkbp.Artikelnummer, mandant.Id);
                // Blank paths from the lookup are filtered out before staging; the same filter
                // follows every lookup in this method.
                sourceDocs = GetPositionDocumentsSammelmappe(mandant, druckBeleg, docConfig, vkbp.BelPosID, artikelItem, vkbp.AuspraegungIDValue, docConfig.Selektion, docConfig.Name).Where(p => !String.IsNullOrWhiteSpace(p)).ToList();
                AddDocuments(sourceDocs, druckBeleg, docConfig, dokumentModus);
              }
            }
            else
            {
              EKBelegePositionenSet pos = mandant.MainDevice.Entities.EKBelegePositionen.GetList(dataParameterList);
              foreach (EKBelegePositionenItem ekbp in pos)
              {
                ArtikelItem artikelItem = mandant.MainDevice.Entities.Artikel.GetItem(ekbp.Artikelnummer, mandant.Id);
                sourceDocs = GetPositionDocumentsSammelmappe(mandant, druckBeleg, docConfig, ekbp.BelPosID, artikelItem, ekbp.AuspraegungIDValue, docConfig.Selektion, docConfig.Name).Where(p => !String.IsNullOrWhiteSpace(p)).ToList();
                AddDocuments(sourceDocs, druckBeleg, docConfig, dokumentModus);
              }
            }
            break;
          // Batch collection folder: reads the batch rows of every position and stages the
          // documents of each batch. As with the article folder, finding nothing adds no warning.
          case DokumentHerkunftstyp.Chargensammelmappe:
            if (druckBeleg.Erfassungsart == ErfassungsArtKonstanten.Verkauf)
            {
              VKBelegePositionenSet pos = mandant.MainDevice.Entities.VKBelegePositionen.GetList(dataParameterList);
              foreach (VKBelegePositionenItem vkbp in pos)
              {
                ArtikelItem artikelItem = mandant.MainDevice.Entities.Artikel.GetItem(vkbp.Artikelnummer, mandant.Id);

                QueryParameterList dataParameterList2 = new QueryParameterList();
                dataParameterList2.AddClauseParameter(new ClauseParameter("Mandant", mandant.Id));
                dataParameterList2.AddClauseParameter(new ClauseParameter("BelPosID", vkbp.BelPosID));
                // Batch rows are selected per position by mandant and BelPosID.
                VKBelegePositionenChargenSet vkbpc = mandant.MainDevice.Entities.VKBelegePositionenChargen.GetList(dataParameterList2);
                foreach (VKBelegePositionenChargenItem vkbpcItem in vkbpc)
                {
                  sourceDocs = GetChargenDocumentsSammelmappe(mandant, druckBeleg, docConfig, vkbp.BelPosID, artikelItem, vkbp.AuspraegungIDValue, vkbpcItem.Charge, docConfig.Selektion, docConfig.Name).Where(p => !String.IsNullOrWhiteSpace(p)).ToList();
                  AddDocuments(sourceDocs, druckBeleg, docConfig, dokumentModus);
                }
              }
            }
            else
            {
              EKBelegePositionenSet pos = mandant.MainDevice.Entities.EKBelegePositionen.GetList(dataParameterList);
              foreach (EKBelegePositionenItem ekbp in pos)
              {
                ArtikelItem artikelItem = mandant.MainDevice.Entities.Artikel.GetItem(ekbp.Artikelnummer, mandant.Id);

                QueryParameterList dataParameterList2 = new QueryParameterList();
                dataParameterList2.AddClauseParameter(new ClauseParameter("Mandant", mandant.Id));
                dataParameterList2.AddClauseParameter(new ClauseParameter("BelPosID", ekbp.BelPosID));
                EKBelegePositionenChargenSet vkbpc = mandant.MainDevice.Entities.EKBelegePositionenChargen.GetList(dataParameterList2);
                foreach (EKBelegePositionenChargenItem vkbpcItem in vkbpc)
                {
                  sourceDocs = GetChargenDocumentsSammelmappe(mandant, druckBeleg, docConfig, ekbp.BelPosID, artikelItem, ekbp.AuspraegungIDValue, vkbpcItem.Charge, docConfig.Selektion, docConfig.Name).Where(p => !String.IsNullOrWhiteSpace(p)).ToList();
                  AddDocuments(sourceDocs, druckBeleg, docConfig, dokumentModus);
                }
              }
            }
            break;
          // This origin type is accepted but gathers no documents.
          case DokumentHerkunftstyp.KundenLieferantensammelmappe:
            break;

          // Address collection folder: one lookup for the whole Beleg, based on the recipient
          // account's address. No warning is added when it is empty.
          case DokumentHerkunftstyp.Adresssammelmappe:
            sourceDocs = GetAdresssammelmappeDocuments(mandant, druckBeleg, docConfig).Where(p => !String.IsNullOrWhiteSpace(p)).ToList();
            AddDocuments(sourceDocs, druckBeleg, docConfig, dokumentModus);
            break;

          // Directory pattern per position: matches files in the Quellpfad directory once for each
          // position. A position without a matching file adds a WarnungPosition line.
          case DokumentHerkunftstyp.PfadPosition:
            if (druckBeleg.Erfassungsart == ErfassungsArtKonstanten.Verkauf)
            {
              VKBelegePositionenSet pos = mandant.MainDevice.Entities.VKBelegePositionen.GetList(dataParameterList);
              foreach (VKBelegePositionenItem vkbp in pos)
              {
                sourceDocs = GetPositionDocuments(mandant, druckBeleg, docConfig, vkbp.BelPosID, vkbp.Artikelnummer).Where(p => !String.IsNullOrWhiteSpace(p)).ToList();
                // For example, in mode Druck, position 3 with article 4711 and no matching file
                // appends a line starting "Druck: " that names position 3 and article 4711.
                if (sourceDocs.Count == 0)
                  druckBeleg.WarnungText += String.Format(WarnungPosition, GetDocumentHerkunftText(dokumentModus), vkbp.Position, vkbp.Artikelnummer);
                else
                  AddDocuments(sourceDocs, druckBeleg, docConfig, dokumentModus);
              }
            }
            else
            {
              EKBelegePositionenSet pos = mandant.MainDevice.Entities.EKBelegePositionen.GetList(dataParameterList);
              foreach (EKBelegePositionenItem ekbp in pos)
              {
                sourceDocs = GetPositionDocuments(mandant, druckBeleg, docConfig, ekbp.BelPosID, ekbp.Artikelnummer).Where(p => !String.IsNullOrWhiteSpace(p)).ToList();
                if (sourceDocs.Count == 0)
                  druckBeleg.WarnungText += String.Format(WarnungPosition, GetDocumentHerkunftText(dokumentModus), ekbp.Position, ekbp.Artikelnummer);
                else
                  AddDocuments(sourceDocs, druckBeleg, docConfig, dokumentModus);
              }
            }
            break;

          // Directory pattern for the whole Beleg: one match run, with a WarnungBeleg line when
          // nothing matches.
          case DokumentHerkunftstyp.PfadBelege:
            sourceDocs = GetBelegDocuments(mandant, druckBeleg, docConfig).Where(p => !String.IsNullOrWhiteSpace(p)).ToList();
            if (sourceDocs.Count == 0)
            {
              druckBeleg.WarnungText += String.Format(WarnungBeleg, GetDocumentHerkunftText(dokumentModus));
            }
            else
              AddDocuments(sourceDocs, druckBeleg, docConfig, dokumentModus);
            break;

          // Directory pattern per position and batch: the pattern is resolved once for each batch
          // row of each position.
          case DokumentHerkunftstyp.PfadPositionCharge:
            if (druckBeleg.Erfassungsart == ErfassungsArtKonstanten.Verkauf)
            {
              VKBelegePositionenSet pos = mandant.MainDevice.Entities.VKBelegePositionen.GetList(dataParameterList);
              foreach (VKBelegePositionenItem vkbp in pos)
              {
                ArtikelItem artikelItem = mandant.MainDevice.Entities.Artikel.GetItem(vkbp.Artikelnummer, mandant.Id);

                QueryParameterList dataParameterList2 = new QueryParameterList();
                dataParameterList2.AddClauseParameter(new ClauseParameter("Mandant", mandant.Id));
                dataParameterList2.AddClauseParameter(new ClauseParameter("BelPosID", vkbp.BelPosID));
                VKBelegePositionenChargenSet vkbpc = mandant.MainDevice.Entities.VKBelegePositionenChargen.GetList(dataParameterList2);
                foreach (VKBelegePositionenChargenItem vkbpcItem in vkbpc)
                {
                  sourceDocs = GetPositionChargeDocuments(mandant, druckBeleg, docConfig, vkbp.BelPosID, vkbp.Artikelnummer, vkbpcItem.Charge).Where(p => !String.IsNullOrWhiteSpace(p)).ToList();
                  // A missing batch document only warns when the article's user field
                  // USER_ErwDruckChargendokErforderlich converts to true. Otherwise the empty list
                  // goes to AddDocuments, which then adds nothing.
                  if (sourceDocs.Count == 0 && ConversionHelper.ToBoolean(artikelItem.UserDefinedFields["USER_ErwDruckChargendokErforderlich"].Value))
                    druckBeleg.WarnungText += String.Format(WarnungPositionCharge, GetDocumentHerkunftText(dokumentModus), vkbp.Position, vkbp.Artikelnummer, vkbpcItem.Charge);
                  else
                    AddDocuments(sourceDocs, druckBeleg, docConfig, dokumentModus);
                }
              }
            }
            else
            {
              EKBelegePositionenSet pos = mandant.MainDevice.Entities.EKBelegePositionen.GetList(dataParameterList);
              foreach (EKBelegePositionenItem ekbp in pos)
              {
                ArtikelItem artikelItem = mandant.MainDevice.Entities.Artikel.GetItem(ekbp.Artikelnummer, mandant.Id);

                QueryParameterList dataParameterList2 = new QueryParameterList();
                dataParameterList2.AddClauseParameter(new ClauseParameter("Mandant", mandant.Id));
                dataParameterList2.AddClauseParameter(new ClauseParameter("BelPosID", ekbp.BelPosID));
                EKBelegePositionenChargenSet vkbpc = mandant.MainDevice.Entities.EKBelegePositionenChargen.GetList(dataParameterList2);
                foreach (EKBelegePositionenChargenItem vkbpcItem in vkbpc)
                {
                  sourceDocs = GetPositionChargeDocuments(mandant, druckBeleg, docConfig, ekbp.BelPosID, ekbp.Artikelnummer, vkbpcItem.Charge).Where(p => !String.IsNullOrWhiteSpace(p)).ToList();
                  if (sourceDocs.Count == 0 && ConversionHelper.ToBoolean(artikelItem.UserDefinedFields["USER_ErwDruckChargendokErforderlich"].Value))
                    druckBeleg.WarnungText += String.Format(WarnungPositionCharge, GetDocumentHerkunftText(dokumentModus), ekbp.Position, ekbp.Artikelnummer, vkbpcItem.Charge);
                  else
                    AddDocuments(sourceDocs, druckBeleg, docConfig, dokumentModus);
                }
              }
            }
            break;
        }
      }
    }
    /// <summary>
    /// Maps the mode to the prefix that starts each warning line; any other mode gets no prefix.
    /// </summary>
    private static string GetDocumentHerkunftText(DokumentModus dokumentModus)
    {
      switch (dokumentModus)
      {
        case DokumentModus.Druck:
          return "Druck: ";
        case DokumentModus.Email:
          return "E-Mailversand: ";
        default:
          return String.Empty;
      }
    }

    /// <summary>
    /// Copies each source file into a per-mode folder under the system temp path and records it as
    /// an ErwDruckBelegeDocument. The entry carries the configuration's ID, printer and email
    /// settings, plus the source path, target path and size. Creates the Dokumente list only when
    /// it is null, so earlier entries are kept.
    /// </summary>
    private static void AddDocuments(List<string> sourceDocs, ErwDruckBelege druckBeleg, ErwDruckDataDocumentConfig docConfig, DokumentModus dokumentModus)
    {
      if (druckBeleg.Dokumente == null)
        druckBeleg.Dokumente = new List<ErwDruckBelegeDocument>();
      foreach (string s in sourceDocs)
      {
        // Druck files go to abaErwDruck_Druck; every other mode goes to abaErwDruck_Mail.
        string directory = dokumentModus == DokumentModus.Druck ? "abaErwDruck_Druck" : "abaErwDruck_Mail";
        string tempDirectory = Path.Combine(Path.GetTempPath(), directory);
        if (!Directory.Exists(tempDirectory))
          Directory.CreateDirectory(tempDirectory);
        // The target keeps only the source file name. Two sources with the same name in one mode
        // therefore land on the same temp file, and the later copy replaces the earlier one.
        string sTarget = Path.Combine(Path.GetTempPath(), directory, Path.GetFileName(s));
        // An existing target is deleted first, and Copy is also told to overwrite.
        if (File.Exists(sTarget))
          File.Delete(sTarget);
        File.Copy(s, sTarget, true);
        FileInfo fileInfo = new FileInfo(sTarget);
        // Size in megabytes with a divisor of 1,000,000; for example, a 2,500,000-byte file gives
        // 2.5.
        decimal size = ConversionHelper.ToDecimal(fileInfo.Length) / 1000000;
        druckBeleg.Dokumente.Add(new ErwDruckBelegeDocument { ID = docConfig.ID, Drucker = docConfig.Drucker, Modus = dokumentModus, Quelldatei = s, Zieldatei = sTarget, IstEmailEinzelversand = docConfig.IstEmailEinzelversand, EmailAdresseEmpfaenger = docConfig.EmailAdresseEmpfaenger, Size = size });
      }
    }

    /// <summary>
    /// Gets the address collection paths for the Beleg and fills the account and address
    /// placeholders in each.
    /// </summary>
    private static List<string> GetAdresssammelmappeDocuments(Mandant mandant, ErwDruckBelege druckBeleg, ErwDruckDataDocumentConfig docConfig)
    {
      List<string> returnValues = new List<string>();
      IEnumerable<string> values = ErwDruckBelegeDocumentData.GetEmailBelegDocumentsSammelmappeAdresse(mandant, druckBeleg.Erfassungsart, druckBeleg.BelID, docConfig.Selektion);

      foreach (string value in values)
      {
        string sourcePath = ReplaceDocumentAdresseKtoPlatzhalter(mandant, druckBeleg, value);
        returnValues.Add(sourcePath);
      }
      return returnValues;
    }
    /// <summary>
    /// Gets the article collection paths for one position and fills {Artikelnummer}, {Matchcode}
    /// and {EANNummer} from the article and its variant.
    /// </summary>
    private static List<string> GetPositionDocumentsSammelmappe(Mandant mandant, ErwDruckBelege druckBeleg, ErwDruckDataDocumentConfig docConfig, int BelPosId, ArtikelItem artikelItem, int auspraegungId, DokumentSelektion selektion, string configFilename)
    {

      List<string> returnValues = new List<string>();
      IEnumerable<string> values = ErwDruckBelegeDocumentData.GetEmailBelegPositionDocumentsSammelmappeArtikel(mandant, druckBeleg.Erfassungsart, druckBeleg.BelID, BelPosId, selektion);

      foreach (string value in values)
      {
        string sourcePath = ReplaceDocumentArtikelPlatzhalter(mandant, artikelItem, auspraegungId, value);
        returnValues.Add(sourcePath);
      }
      return returnValues;
    }

    /// <summary>
    /// Gets the batch collection paths for one position and batch, and replaces only {Charge} in
    /// each.
    /// </summary>
    private static List<string> GetChargenDocumentsSammelmappe(Mandant mandant, ErwDruckBelege druckBeleg, ErwDruckDataDocumentConfig docConfig, int BelPosId, ArtikelItem artikelItem, int auspraegungId, String charge, DokumentSelektion selektion, string configFilename)
    {
      List<string> returnValues = new List<string>();
      IEnumerable<string> values = ErwDruckBelegeDocumentData.GetEmailBelegPositionDocumentsSammelmappeChargen(mandant, druckBeleg.Erfassungsart, druckBeleg.BelID, BelPosId, charge, selektion);

      foreach (string value in values)
      {
        string sourcePath = ReplaceDocumentChargePlatzhalter(mandant, artikelItem.Artikelnummer, auspraegungId, charge, value);
        returnValues.Add(sourcePath);
      }
      return returnValues;
    }
    /// <summary>
    /// Turns matched directory files (full path mapped to captured version) into final paths.
    /// Entries with a blank key are skipped, Beleg placeholders are applied to the path again, and
    /// {Version} is replaced whenever a version was captured.
    /// </summary>
    private static List<string> GetBelegDocuments(Mandant mandant, ErwDruckBelege druckBeleg, ErwDruckDataDocumentConfig docConfig)
    {
      List<string> returnValues = new List<string>();
      IDictionary<string, string> values = GetBelegDocumentFiles(mandant, druckBeleg, docConfig);

      foreach (KeyValuePair<string, string> value in values)
      {
        if (String.IsNullOrWhiteSpace(value.Key))
          continue;
        string sourcePath = ReplaceDocumentBelegPlatzhalter(mandant, druckBeleg, value.Key);
        if (!String.IsNullOrWhiteSpace(value.Value))
          sourcePath = ReplaceDocumentVersionPlatzhalter(value.Value, sourcePath);
        returnValues.Add(sourcePath);
      }
      return returnValues;
    }
    /// <summary>
    /// Same steps as GetBelegDocuments for a single position; the placeholders are filled from the
    /// position and its article.
    /// </summary>
    private static List<string> GetPositionDocuments(Mandant mandant, ErwDruckBelege druckBeleg, ErwDruckDataDocumentConfig docConfig, int belPosId, string artikelnummer)
    {
      List<string> returnValues = new List<string>();
      
      IDictionary<string, string> values = GetBelegPositionDocumentFiles(mandant, druckBeleg, docConfig, belPosId, artikelnummer);

      foreach (KeyValuePair<string, string> value in values)
      {
        if (String.IsNullOrWhiteSpace(value.Key))
          continue;
        
        string sourcePath = ReplaceDocumentPositionPlatzhalter(mandant, druckBeleg, belPosId, value.Key);
        if (!String.IsNullOrWhiteSpace(value.Value))
          sourcePath = ReplaceDocumentVersionPlatzhalter(value.Value, sourcePath);
        returnValues.Add(sourcePath);
      }
      return returnValues;
    }
    /// <summary>
    /// Like GetPositionDocuments, with {Charge} also resolved from the given batch.
    /// </summary>
    private static List<string> GetPositionChargeDocuments(Mandant mandant, ErwDruckBelege druckBeleg, ErwDruckDataDocumentConfig docConfig, int belPosId, string artikelnummer, string charge)
    {
      List<string> returnValues = new List<string>();

      IDictionary<string, string> values = GetBelegPositionChargeDocumentFiles(mandant, druckBeleg, docConfig, belPosId, artikelnummer, charge);

      foreach (KeyValuePair<string, string> value in values)
      {
        if (String.IsNullOrWhiteSpace(value.Key))
          continue;

        string sourcePath = ReplaceDocumentPositionPlatzhalter(mandant, druckBeleg, belPosId, value.Key, charge);
        if (!String.IsNullOrWhiteSpace(value.Value))
          sourcePath = ReplaceDocumentVersionPlatzhalter(value.Value, sourcePath);

        returnValues.Add(sourcePath);
      }
      return returnValues;
    }

    /// <summary>
    /// Splits Quellpfad into directory, name and extension, fills Beleg placeholders in the name
    /// only, and matches the directory's files against that name. Placeholders in the directory or
    /// extension stay literal. Selektion keeps all matches, or the first or last by full-path sort
    /// order; any other value returns an empty dictionary.
    /// </summary>
    private static IDictionary<string, string> GetBelegDocumentFiles(Mandant mandant, ErwDruckBelege druckBeleg, ErwDruckDataDocumentConfig erwDruckDocConfig)
    {
      Dictionary<string, string> returnValue = new Dictionary<string, string>();

      string filenameSeparator = erwDruckDocConfig.QuellpfadTrennzeichen;
      string directory = Path.GetDirectoryName(erwDruckDocConfig.Quellpfad);
      string filename = Path.GetFileNameWithoutExtension(erwDruckDocConfig.Quellpfad);
      string fileExtension = Path.GetExtension(erwDruckDocConfig.Quellpfad);
      filename = ReplaceDocumentBelegPlatzhalter(mandant, druckBeleg, filename);
      switch (erwDruckDocConfig.Selektion)
      {
        case DokumentSelektion.AlleDokumente:
          foreach (KeyValuePair<string, string> item in GetDirectoryFullFilename(directory, filename, erwDruckDocConfig.Name, filenameSeparator, fileExtension))
            returnValue.Add(item.Key, item.Value);
          break;
        case DokumentSelektion.ErstesDokument:
          // With no match, FirstOrDefault yields a pair whose key and value are both null, and the
          // check below drops it.
          KeyValuePair<string, string> first = GetDirectoryFullFilename(directory, filename, erwDruckDocConfig.Name, filenameSeparator, fileExtension).OrderBy(p => p.Key).FirstOrDefault();
          if (!String.IsNullOrWhiteSpace(first.Key) || !String.IsNullOrWhiteSpace(first.Value))
            returnValue.Add(first.Key, first.Value);
          break;
        case DokumentSelektion.LetztesDokument:
          KeyValuePair<string, string> last = GetDirectoryFullFilename(directory, filename, erwDruckDocConfig.Name, filenameSeparator, fileExtension).OrderByDescending(p => p.Key).FirstOrDefault();
          if (!String.IsNullOrWhiteSpace(last.Key) || !String.IsNullOrWhiteSpace(last.Value))
            returnValue.Add(last.Key, last.Value);
          break;
      }
      return returnValue;
    }

    /// <summary>
    /// Position variant of GetBelegDocumentFiles: the name pattern gets the position's article
    /// number and matchcode.
    /// </summary>
    private static IDictionary<string, string> GetBelegPositionDocumentFiles(Mandant mandant, ErwDruckBelege druckBeleg, ErwDruckDataDocumentConfig erwDruckDocConfig, int belPosId, string artikelnummer)
    {
      Dictionary<string, string> returnValue = new Dictionary<string, string>();

      string filenameSeparator = erwDruckDocConfig.QuellpfadTrennzeichen;
      string directory = Path.GetDirectoryName(erwDruckDocConfig.Quellpfad);
      string filename = Path.GetFileNameWithoutExtension(erwDruckDocConfig.Quellpfad);
      string fileExtension = Path.GetExtension(erwDruckDocConfig.Quellpfad);
      filename = ReplaceDocumentPositionPlatzhalter(mandant, druckBeleg, belPosId, filename);
      switch (erwDruckDocConfig.Selektion)
      {
        case DokumentSelektion.AlleDokumente:
          foreach (KeyValuePair<string, string> item in GetDirectoryFullFilename(directory, filename, erwDruckDocConfig.Name, filenameSeparator, fileExtension, artikelnummer))
            returnValue.Add(item.Key, item.Value);
          break;
        case DokumentSelektion.ErstesDokument:
          KeyValuePair<string, string> first = GetDirectoryFullFilename(directory, filename, erwDruckDocConfig.Name, filenameSeparator, fileExtension, artikelnummer).OrderBy(p => p.Key).FirstOrDefault();
          if (!String.IsNullOrWhiteSpace(first.Key) || !String.IsNullOrWhiteSpace(first.Value))
            returnValue.Add(first.Key, first.Value);
          break;
        case DokumentSelektion.LetztesDokument:
          KeyValuePair<string, string> last = GetDirectoryFullFilename(directory, filename, erwDruckDocConfig.Name, filenameSeparator, fileExtension, artikelnummer).OrderByDescending(p => p.Key).FirstOrDefault();
          if (!String.IsNullOrWhiteSpace(last.Key) || !String.IsNullOrWhiteSpace(last.Value))
            returnValue.Add(last.Key, last.Value);
          break;
      }
      return returnValue;
    }

    /// <summary>
    /// Batch variant: the name pattern additionally gets {Charge}.
    /// </summary>
    private static IDictionary<string, string> GetBelegPositionChargeDocumentFiles(Mandant mandant, ErwDruckBelege druckBeleg, ErwDruckDataDocumentConfig erwDruckDocConfig, int belPosId, string artikelnummer, string charge)
    {
      Dictionary<string, string> returnValue = new Dictionary<string, string>();

      string filenameSeparator = erwDruckDocConfig.QuellpfadTrennzeichen;
      string directory = Path.GetDirectoryName(erwDruckDocConfig.Quellpfad);
      string filename = Path.GetFileNameWithoutExtension(erwDruckDocConfig.Quellpfad);
      string fileExtension = Path.GetExtension(erwDruckDocConfig.Quellpfad);
      filename = ReplaceDocumentPositionPlatzhalter(mandant, druckBeleg, belPosId, filename, charge);
      switch (erwDruckDocConfig.Selektion)
      {
        case DokumentSelektion.AlleDokumente:
          foreach (KeyValuePair<string, string> item in GetDirectoryFullFilename(directory, filename, erwDruckDocConfig.Name, filenameSeparator, fileExtension, artikelnummer, charge))
            returnValue.Add(item.Key, item.Value);
          break;
        case DokumentSelektion.ErstesDokument:
          KeyValuePair<string, string> first = GetDirectoryFullFilename(directory, filename, erwDruckDocConfig.Name, filenameSeparator, fileExtension, artikelnummer, charge).OrderBy(p => p.Key).FirstOrDefault();
          if (!String.IsNullOrWhiteSpace(first.Key) || !String.IsNullOrWhiteSpace(first.Value))
            returnValue.Add(first.Key, first.Value);
          break;
        case DokumentSelektion.LetztesDokument:
          KeyValuePair<string, string> last = GetDirectoryFullFilename(directory, filename, erwDruckDocConfig.Name, filenameSeparator, fileExtension, artikelnummer, charge).OrderByDescending(p => p.Key).FirstOrDefault();
          if (!String.IsNullOrWhiteSpace(last.Key) || !String.IsNullOrWhiteSpace(last.Value))
            returnValue.Add(last.Key, last.Value);
          break;
      }
      return returnValue;
    }

    /// <summary>
    /// The shorter overloads pad the two extra key arguments with empty strings.
    /// </summary>
    private static IDictionary<string, string> GetDirectoryFullFilename(string configDirectory, string configFilename, string configDocName, string configFilenameSeparator, string configFileExtension)
    {
      return GetDirectoryFullFilename(configDirectory, configFilename, configDocName, configFilenameSeparator, configFileExtension, String.Empty, String.Empty);
    }

    private static IDictionary<string, string> GetDirectoryFullFilename(string configDirectory, string configFilename, string configDocName, string configFilenameSeparator, string configFileExtension, string key1)
    {
      return GetDirectoryFullFilename(configDirectory, configFilename, configDocName, configFilenameSeparator, configFileExtension, key1, String.Empty);
    }

    /// <summary>
    /// Matches files in configDirectory against a name pattern and returns full path mapped to
    /// captured version. The pattern and each file name without extension are split on every
    /// character of the separator. Segment counts must be equal; a pattern segment that is exactly
    /// "{Version}" accepts any text and captures it, and every other segment must match exactly
    /// (ordinal, case-sensitive). For example, with separator "_", the pattern "4711_{Version}"
    /// matches "4711_3.pdf" with version "3", but not "4711_3_a.pdf" or "4712_3.pdf".
    /// </summary>
    private static IDictionary<string, string> GetDirectoryFullFilename(string configDirectory, string configFilename, string configDocName, string configFilenameSeparator, string configFileExtension, string key1, string key2)
    {
      List<string> itemsConfig = new List<string>();
      // Without a separator the whole name is one segment, so only an exact name matches, or any
      // name when the pattern is just {Version}.
      if (!String.IsNullOrWhiteSpace(configFilenameSeparator))
        itemsConfig = configFilename.Split(ConversionHelper.ToString(configFilenameSeparator).ToCharArray()).ToList();
      else
        itemsConfig.Add(configFilename);
      IDictionary<string, string> returnValue = new Dictionary<string, string>();
      // Only the top directory is searched. A directory that doesn't exist makes EnumerateFiles
      // throw.
      IEnumerable<string> files = Directory.EnumerateFiles(configDirectory);
      // Only files with the configured extension are considered; their name segments are checked
      // below. The comparison is case-sensitive.
      files = files.Where(p => Path.GetExtension(p) == configFileExtension);
      foreach (string fileName in files)
      {
        string fileNameWOExt = Path.GetFileNameWithoutExtension(fileName);
        string fileExt = Path.GetExtension(fileName);
        List<string> itemsDirectory = new List<string>();
        if (!String.IsNullOrWhiteSpace(configFilenameSeparator))
          itemsDirectory = fileNameWOExt.Split(configFilenameSeparator.ToCharArray()).ToList();
        else
          itemsDirectory.Add(fileNameWOExt);
        // A different segment count rules the file out before any segment is compared.
        if (itemsDirectory.Count != itemsConfig.Count)
          continue;
        if (fileExt != configFileExtension)
          continue;
        // Set on the first mismatching segment; the loop stops and the file is skipped.
        Boolean noChargeMatch = false;
        // If several segments are {Version}, the last one wins.
        String version = String.Empty;
        for (int i = 0; i <= itemsDirectory.Count - 1; i++)
        {
          if (noChargeMatch)
            break;
          else
          {
            // Pattern segments that still hold a placeholder other than {Version} must appear
            // literally in the file name.
            if (itemsConfig[i] == "{Version}")
              version = itemsDirectory[i];
            else
            {
              if (itemsConfig[i] == "{Artikelnummer}")
              {
                if (itemsConfig[i] != itemsDirectory[i])
                {
                  noChargeMatch = true;
                  break;
                }
              }

              if (itemsDirectory[i] != itemsConfig[i])
              {
                noChargeMatch = true;
                break;
              }
            }
          }

        }
        if (noChargeMatch)
          continue;
        // The key can't repeat, because each full path is enumerated once.
        returnValue.Add(fileName, version);

      }
      return returnValue;
    }

    /// <summary>
    /// Loads the position by ID from the VK or EK table depending on Erfassungsart and fills
    /// {Artikelnummer} and {Matchcode}. {Charge} is filled only when a non-blank batch is passed.
    /// </summary>
    private static string ReplaceDocumentPositionPlatzhalter(Mandant mandant, ErwDruckBelege druckBeleg, int belPosId, string filename, string charge = "")
    {
      if (druckBeleg.Erfassungsart == ErfassungsArtKonstanten.Verkauf)
      {
        VKBelegePositionenItem position = mandant.MainDevice.Entities.VKBelegePositionen.GetItem(belPosId, mandant.Id);
        filename = ReplaceDocumentVKPositionPlatzhalter(mandant, position, filename);
        if (!String.IsNullOrWhiteSpace(charge))
          filename = ReplaceDocumentChargePlatzhalter(mandant, position.ArtikelnummerValue, position.AuspraegungIDValue, charge, filename);
      }
      else
      {
        EKBelegePositionenItem position = mandant.MainDevice.Entities.EKBelegePositionen.GetItem(belPosId, mandant.Id);
        filename = ReplaceDocumentEKPositionPlatzhalter(mandant, position, filename);
        if (!String.IsNullOrWhiteSpace(charge))
          filename = ReplaceDocumentChargePlatzhalter(mandant, position.ArtikelnummerValue, position.AuspraegungIDValue, charge, filename);
      }
      return filename;
    }
    /// <summary>
    /// Replaces {Artikelnummer} with the position's article number and {Matchcode} with the
    /// article's matchcode.
    /// </summary>
    private static string ReplaceDocumentVKPositionPlatzhalter(Mandant mandant, VKBelegePositionenItem position, string filename)
    {
      ArtikelItem artikelItem = mandant.MainDevice.Entities.Artikel.GetItem(position.Artikelnummer, mandant.Id);
      ArtikelVariantenItem artikelAuspraegung = mandant.MainDevice.Entities.ArtikelVarianten.GetItem(position.Artikelnummer, mandant.Id, position.AuspraegungIDValue);
      filename = filename.Replace("{Artikelnummer}", position.Artikelnummer);
      filename = filename.Replace("{Matchcode}", artikelItem.MatchcodeValue);
      return filename;

    }
    /// <summary>
    /// Purchase counterpart with the same two replacements.
    /// </summary>
    private static string ReplaceDocumentEKPositionPlatzhalter(Mandant mandant, EKBelegePositionenItem position, string filename)
    {
      ArtikelItem artikelItem = mandant.MainDevice.Entities.Artikel.GetItem(position.Artikelnummer, mandant.Id);
      ArtikelVariantenItem artikelAuspraegung = mandant.MainDevice.Entities.ArtikelVarianten.GetItem(position.Artikelnummer, mandant.Id, position.AuspraegungIDValue);
      filename = filename.Replace("{Artikelnummer}", position.Artikelnummer);
      filename = filename.Replace("{Matchcode}", artikelItem.MatchcodeValue);
      return filename;
    }
    /// <summary>
    /// Loads the Beleg and returns the name unchanged when it isn't found. Otherwise, the report
    /// name of the first entry in the print process's Drueckbelege list decides the
    /// {BelegartVariante} text.
    /// </summary>
    private static string ReplaceDocumentBelegPlatzhalter(Mandant mandant, ErwDruckBelege druckBeleg, string filename)
    {
      var belegDataProvider = new AbfBelegDataProvider();
      Beleg beleg = belegDataProvider.GetBeleg(mandant, druckBeleg.Erfassungsart, druckBeleg.BelID);
      if (beleg == null)
        return filename;//Kein Beleg => keine Ersetzungen
      
      string tafelBericht = druckBeleg.DruckProzess.Drueckbelege.FirstOrDefault().BerichtName;
      filename = ReplaceDocumentBelegPlatzhalter(mandant, beleg, filename, tafelBericht);
      
      return filename;
    }
    /// <summary>
    /// Fills the Beleg-level placeholders in sequence. string.Replace changes every occurrence and
    /// leaves the name untouched when a placeholder is absent.
    /// </summary>
    private static string ReplaceDocumentBelegPlatzhalter(Mandant mandant, Beleg beleg,   string filename, string bericht)
    {
      
      filename = filename.Replace("{Mandant}", ConversionHelper.ToString(mandant.Id));

      string belegartVariante = ErwDruckHelper.GetBelegartBezeichnungReport(beleg, bericht);
      filename = filename.Replace("{BelegartVariante}", belegartVariante);

      filename = filename.Replace("{Vorgang}", ConversionHelper.ToString(beleg.VorgangsHandle));

      filename = filename.Replace("{Periode}", ConversionHelper.ToString(beleg.Periode));
      filename = filename.Replace("{Belegjahr}", ConversionHelper.ToString(beleg.Belegjahr));
      filename = filename.Replace("{Belegnummer}", ConversionHelper.ToString(beleg.Belegnummer));
      filename = filename.Replace("{A0Empfaenger}", ConversionHelper.ToString(beleg.A0Konto));
      filename = filename.Replace("{A0Matchcode}", ConversionHelper.ToString(beleg.A0Matchcode));
      // Plain {Zeitstempel} becomes the current time as 14 digits (yyyyMMddHHmmss). It doesn't
      // touch the "{Zeitstempel:=" form handled below.
      filename = filename.Replace("{Zeitstempel}", ConversionHelper.ToString(DateTime.Now.ToString("yyyyMMddHHmmss")));
      // Becomes EK only for Einkauf, VK for every other Erfassungsart.
      filename = filename.Replace("{Erfassungsart}", beleg.Erfassungsart == ErfassungsArtKonstanten.Einkauf ? "EK" : "VK");


      
      // When HandleReferenzbeleg is non-zero and that Beleg exists, both reference placeholders
      // take the referenced Beleg's values. The two replacements after this block then find
      // nothing left, and otherwise fall back to this Beleg's own number.
      if (beleg.HandleReferenzbeleg != 0)
      {
        var belegDataProvider = new AbfBelegDataProvider();
        Beleg belegReferenz = belegDataProvider.GetBeleg(mandant, beleg.Erfassungsart, beleg.HandleReferenzbeleg);
        if (belegReferenz != null)
        {
          filename = filename.Replace("{ReferenzBelegnummer}", ConversionHelper.ToString(belegReferenz.Belegnummer));
          filename = filename.Replace("{ReferenzBelegnummerFormatiert}", ConversionHelper.ToString(belegReferenz.Belegjahr) + "-" + ConversionHelper.ToString(belegReferenz.Belegnummer));
        }

      }
      filename = filename.Replace("{ReferenzBelegnummer}", ConversionHelper.ToString(beleg.Belegnummer));
      // The formatted form joins Belegjahr and Belegnummer with a hyphen.
      filename = filename.Replace("{ReferenzBelegnummerFormatiert}", ConversionHelper.ToString(beleg.Belegjahr) + "-" + ConversionHelper.ToString(beleg.Belegnummer));

      // A blank Referenznummer leaves {Referenznummer} in the name.
      if (!String.IsNullOrWhiteSpace(beleg.Referenznummer))
        filename = filename.Replace("{Referenznummer}", ConversionHelper.ToString(beleg.Referenznummer));


      // Custom timestamp: everything from "{Zeitstempel:=" to the end of the string is treated as
      // the placeholder, and its final character is dropped as the closing brace. For example,
      // "Doc_{Zeitstempel:=yyyyMMdd}" uses the format "yyyyMMdd". Only the first occurrence is
      // handled. An empty format falls back to yyyyMMddHHmmss.
      if (filename.Contains("{Zeitstempel:="))
      {
        int pos = filename.IndexOf("{Zeitstempel:=");
        string zeitstempelPlatzhalter = filename.Substring(pos, filename.Length - pos);
        pos = zeitstempelPlatzhalter.IndexOf("=") + 1;
        string format = zeitstempelPlatzhalter.Substring(pos, zeitstempelPlatzhalter.Length - pos - 1);
        if (String.IsNullOrWhiteSpace(format)) format = "yyyyMMddHHmmss";
        filename = filename.Replace(zeitstempelPlatzhalter, ConversionHelper.ToString(DateTime.Now.ToString(format)));
      }
      return filename;
    }
    /// <summary>
    /// Follows the Beleg's A0 recipient account to its Kontokorrent entry and that entry's address,
    /// then fills the account and address placeholders.
    /// </summary>
    private static string ReplaceDocumentAdresseKtoPlatzhalter(Mandant mandant, ErwDruckBelege druckBeleg, string filename)
    {
      string kontoNummer = String.Empty;
      if (druckBeleg.Erfassungsart == ErfassungsArtKonstanten.Verkauf)
        kontoNummer = mandant.MainDevice.Entities.VKBelege.GetItem(druckBeleg.BelID, mandant.Id).A0EmpfaengerValue;
      else
        kontoNummer = mandant.MainDevice.Entities.EKBelege.GetItem(mandant.Id, druckBeleg.BelID).A0EmpfaengerValue;
      KontokorrentItem ktoItem = mandant.MainDevice.Entities.Kontokorrent.GetItem(kontoNummer, mandant.Id);
      // The account's address number selects the Adressen row; {AdressNr} becomes its numeric
      // Adresse.
      AdressenItem adresse = mandant.MainDevice.Entities.Adressen.GetItem(ktoItem.AdresseValue, mandant.Id);
      filename = filename.Replace("{Konto}", ktoItem.Kto);
      filename = filename.Replace("{KontoMatchcode}", ktoItem.Matchcode);
      filename = filename.Replace("{KontoArt}", ktoItem.KtoArtValue);
      filename = filename.Replace("{AdressNr}", adresse.Adresse.ToString());
      filename = filename.Replace("{AdressMatchcode}", adresse.Matchcode);
      filename = filename.Replace("{Anrede}", adresse.Anrede);
      filename = filename.Replace("{Name1}", adresse.Name1);
      filename = filename.Replace("{Name2}", adresse.Name2);
      filename = filename.Replace("{LieferStrasse}", adresse.LieferStrasse);
      filename = filename.Replace("{LieferPLZ}", adresse.LieferPLZ);
      filename = filename.Replace("{LieferOrt}", adresse.LieferOrt);
      filename = filename.Replace("{LieferLand}", adresse.LieferLand);
      filename = filename.Replace("{LieferZusatz}", adresse.LieferZusatz);
      return filename;
    }
    /// <summary>
    /// Looks up the variant by article number and Auspraegung ID to supply the EAN for {EANNummer}.
    /// </summary>
    private static string ReplaceDocumentArtikelPlatzhalter(Mandant mandant, ArtikelItem artItem, int auspraegungId, string filename)
    {
      ArtikelVariantenItem artikelAuspraegung = mandant.MainDevice.Entities.ArtikelVarianten.GetItem(artItem.Artikelnummer, mandant.Id, auspraegungId);
      filename = filename.Replace("{Artikelnummer}", artItem.Artikelnummer);
      filename = filename.Replace("{Matchcode}", artItem.MatchcodeValue);
      filename = filename.Replace("{EANNummer}", artikelAuspraegung.EANNummerValue);
      return filename;
    }
    /// <summary>
    /// Only {Charge} is replaced; the other parameters don't affect the result.
    /// </summary>
    private static string ReplaceDocumentChargePlatzhalter(Mandant mandant, string artikelnummer, int auspraegungId, string charge, string filename)
    {
      filename = filename.Replace("{Charge}", charge);
      return filename;
    }
    /// <summary>
    /// Puts the segment captured in GetDirectoryFullFilename in place of {Version}.
    /// </summary>
    private static string ReplaceDocumentVersionPlatzhalter(string version, string filename)
    {
      filename = filename.Replace("{Version}", version);
      return filename;
    }
    /// <summary>
    /// Copies a file into the temp root rather than a per-mode subfolder, overwriting an existing
    /// file. Returns the target path, or an empty string when the file isn't there after copying.
    /// </summary>
    private static string CopyFileToTempPath(string sourceFullFilename, string targetFilename)
    {
      string sTarget = Path.Combine(Path.GetTempPath(), targetFilename);
      File.Copy(sourceFullFilename, sTarget, true);
      if (!File.Exists(sTarget))
        return String.Empty;

      return sTarget;
    }

    #endregion
  }
}
