/*
 * Builds a sales-history export for one Mandant and, when an ApplicationContext is given, uploads
 * it to blob storage. Prepare must run before Execute. Prepare sets the temp-file paths, stores
 * the article selection in a table under the Mandant id and _connId, loads the weekly and monthly
 * HistorieItem lists through HistorieData, and attaches them to the XmlExportItem. Execute then
 * writes two CSV files and one XML file to the temp folder, packs them into a zip and deletes the
 * sources. It finally reads the zip, uploads it and deletes it locally. Failures go into Errors,
 * but only Prepare and its helpers rethrow; Execute does not.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.IO;
using System.Xml.Serialization;
using System.IO.Compression;

using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.Shared.RealTimeData.Common;
using belnetor.AbsatzplanKI.Entities;
using belnetor.AbsatzplanKI.Data;
using static belnetor.AbsatzplanKI.abaEnum;
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Wawi.AbsatzplanKI.BlobStorage;

namespace belnetor.Sage100.Wawi.AbsatzplanKI.BusinessLogic
{
    public class AbsatzExportManager
    {
        /// <summary>
        /// Separator passed to HistorieItem.ExportLine for every data row of both CSV files.
        /// </summary>
        private const string ColumnSeparatorExport = ";";
        /// <summary>
        /// Header written as the first line of both the weekly and the monthly CSV, so both files
        /// share one column layout.
        /// </summary>
        private const string HeaderHistorie = "Artikelnummer;AuspraegungId;Hauptartikelgruppe;Vaterartikelgruppe;Artikelgruppe;MengeBasis;Lagerfuehrung;Datum;Aktiv";

        #region private class members

        private Mandant _mandant;
        /// <summary>
        /// Tags the article-selection rows inserted by PrepareFilter and is passed to every
        /// HistorieData query, tying those rows and queries to this instance.
        /// </summary>
        private int _connId;
        private ApplicationContext _context;
        private ApplicationStateInfo _errors;

        private XmlExportItem _xmlExport;
        private string _filename = null;
        private string _filenameHistorieMonat = null;
        private string _filenameHistorieWoche = null;
        private string _filenameXmlFile = null;
        /// <summary>
        /// Set only by the three-argument constructor or by reading ExportZipFilename; Validate
        /// fails and the zip path is incomplete while it is still null.
        /// </summary>
        private string _filenameZipFile = null;
        private string _fullfilenameHistorieMonat = null;
        private string _fullfilenameHistorieWoche = null;
        private string _fullfilenameXmlFile = null;
        private string _fullfilenameZipFile = null;
        /// <summary>
        /// Stays null unless PutFileToBlobStorage runs to its end with a non-null context.
        /// </summary>
        private string _blobfilenameZipFile = null;
        private List<HistorieItem> _historieWoche = null;
        private List<HistorieItem> _historieMonat = null;
        #endregion

        #region Public Properties
        /// <summary>
        /// Recomputed on each read from PropertyManager value 1, the Mandant id and today's date as
        /// "{value}_{id}_yyyy_MM_dd", and also overwrites _filename as a side effect.
        /// </summary>
        public string ExportFilename
        {
            get
            {
                _filename = string.Format("{0}_{1}_{2}", _mandant.PropertyManager.GetValue(1), _mandant.Id, DateTime.Now.ToString("yyyy_MM_dd") );
                return _filename;
            }
        }

        /// <summary>
        /// Reading this has a side effect: it fixes _filenameZipFile, which Validate and
        /// PrepareFilenames then use. It must therefore be read before Prepare when the filename
        /// constructor is not used. A read after midnight yields a different date part.
        /// </summary>
        public string ExportZipFilename
        {
            get
            {
                _filenameZipFile = this.ExportFilename + ".zip";
                return _filenameZipFile;
            }
        }

        /// <summary>
        /// Null until Prepare has run PrepareFilenames, then the temp path plus the zip name.
        /// </summary>
        public string ExportZipFullFilename
        {
            get { return _fullfilenameZipFile; }
        }

        public string ExportBlobZipFilename
        {
            get { return _blobfilenameZipFile; }
        }

        public ApplicationStateInfo Errors
        {
            get { return _errors; }
        }
        #endregion

        #region Konstruktors
        /// <summary>
        /// Leaves every field unset, so Errors returns null and the Mandant-dependent methods have
        /// nothing to work with.
        /// </summary>
        public AbsatzExportManager() { }

        public AbsatzExportManager(Mandant mandant, ApplicationContext context)
        {
            _mandant = mandant;
            // Masking with int.MaxValue clears the sign bit of the Guid hash, giving a value from
            // 0 to int.MaxValue; for example a hash of -5 becomes 2147483643.
            _connId = Guid.NewGuid().GetHashCode() & int.MaxValue;
            _context = context;
            _errors = new ApplicationStateInfo();
            _xmlExport = new XmlExportItem();
        }

        public AbsatzExportManager(Mandant mandant, ApplicationContext context, string filename)
        {
            _mandant = mandant;
            _connId = Guid.NewGuid().GetHashCode() & int.MaxValue;
            _context = context;
            _errors = new ApplicationStateInfo();
            _xmlExport = new XmlExportItem();
            // Only the file-name part is kept, so any directory in the argument is dropped and the
            // zip is always built in the temp folder.
            _filenameZipFile = Path.GetFileName(filename);
        }
        #endregion

        #region public methods

        /// <summary>
        /// PrepareFilter must run before PrepareData because the history queries receive the same
        /// _connId as the inserted selection rows. Empty weekly or monthly data returns false with
        /// an error, while exceptions are recorded and rethrown to the caller.
        /// </summary>
        public bool Prepare(FilterItem filter, AbsatzplanExportFilterModus exportFilterMode, AbsatzplanUmsatzExportModus umsatzExportModus, XmlExportConfigItem xmlExportConfig)
        {
            TraceLog.LogVerbose("AbsatzExportManager.Prepare BEGIN");
            try
            {
                // Prepare Filenames & Filter
                PrepareFilenames();
                PrepareFilter(filter);

                PrepareData(filter, exportFilterMode, umsatzExportModus);

                PrepareXml(xmlExportConfig);

                // The weekly check comes first, so when both lists are empty only the weekly error
                // is recorded.
                if (_historieWoche.Count() == 0)
                {
                    _errors.Add(new ApplicationStateInfoItem(25020, "Fehler bei der Validierung: Keine Wochendaten zu exportieren!", "AbsatzExportManager.Validate", ApplicationStateSeverity.Error));
                    return false;
                }
                if (_historieMonat.Count() == 0)
                {
                    _errors.Add(new ApplicationStateInfoItem(25020, "Fehler bei der Validierung: Keine Monatsdaten zu exportieren!", "AbsatzExportManager.Validate", ApplicationStateSeverity.Error));
                    return false;
                }
                return true;
            }
            catch (Exception ex)
            {
                _errors.Add(new ApplicationStateInfoItem(25020, "Fehler bei Datenaufbereitung: " + ex.Message, "AbsatzExportManager.Prepare", ApplicationStateSeverity.Error));
                TraceLog.LogError("AbsatzExportManager.Prepare ERROR: " + ex.Message);
                throw ex;
            }
            finally
            {
                TraceLog.LogVerbose("AbsatzExportManager.Prepare END");
            }
        }

        /// <summary>
        /// All three generated names share one base B: B_Historie_Monat.csv, B_Historie_Woche.csv
        /// and B.xml.
        /// </summary>
        private void PrepareFilenames()
        {
            try
            {
                _filename = string.Format("{0}_{1}_{2}", _mandant.PropertyManager.GetValue(1), _mandant.Id, DateTime.Now.ToString("yyyy_MM_dd"));
                _filenameHistorieMonat = _filename + "_Historie_Monat.csv";
                _filenameHistorieWoche = _filename + "_Historie_Woche.csv";
                _filenameXmlFile = _filename + ".xml";

                // Path.GetTempPath returns a path ending in a directory separator, which is why
                // the targets below are built by plain concatenation.
                string tempPath = Path.GetTempPath();

                // Targets
                _fullfilenameHistorieMonat = tempPath + _filenameHistorieMonat;
                _fullfilenameHistorieWoche = tempPath + _filenameHistorieWoche;
                _fullfilenameXmlFile = tempPath + _filenameXmlFile;
                // The zip name is not recomputed here; whatever _filenameZipFile holds at this
                // point becomes part of the path.
                _fullfilenameZipFile = tempPath + _filenameZipFile;
            }
            catch (Exception ex)
            {
                _errors.Add(new ApplicationStateInfoItem(25020, "Fehler bei Datenaufbereitung: " + ex.Message, "AbsatzExportManager.PrepareFilenames", ApplicationStateSeverity.Error));
                TraceLog.LogError("AbsatzExportManager.PrepareFilenames ERROR: " + ex.Message);
                throw ex;
            }
        }

        /// <summary>
        /// Artikelauswahl has the form "nr::id";"nr::id"; quotes around each entry are stripped and empty
        /// entries skipped. An entry without "::" or with a non-numeric id throws and aborts Prepare.
        /// </summary>
        private void PrepareFilter(FilterItem filter)
        {
            try
            {
                string[] sep1 = new string[] { ";" };
                string[] sep2 = new string[] { "::" };
                List<tabaAbsatzplanungKIExportItem> selected = new List<tabaAbsatzplanungKIExportItem>();
                // With no selection nothing is inserted, and the history queries run with only the
                // remaining filter settings.
                if (String.IsNullOrWhiteSpace(filter.Artikelauswahl))
                    return;
                string[] artsel = filter.Artikelauswahl.Split(sep1, StringSplitOptions.RemoveEmptyEntries);
                foreach (string s in artsel)
                {
                    // For the entry "\"A100::7\"" the trim leaves A100::7, which splits into
                    // "A100" and "7"; any further "::" parts are ignored.
                    string[] s2 = s.Trim('"').Split(sep2, StringSplitOptions.None);
                    selected.Add(new tabaAbsatzplanungKIExportItem(_mandant.Id, _connId, s2[0], Convert.ToInt32(s2[1])));
                }
                // All selected rows are inserted in one call on the Mandant's main connection and
                // inside its current transaction.
                tabaAbsatzplanungKIExportData.Insert(_mandant.MainDevice.RealConnection(), _mandant.MainDevice.RealTransaction(), selected, _mandant.Id, _connId);
            }
            catch (Exception ex)
            {
                _errors.Add(new ApplicationStateInfoItem(25020, "Fehler bei Datenaufbereitung: " + ex.Message, "AbsatzExportManager.PrepareFilter", ApplicationStateSeverity.Error));
                TraceLog.LogError("AbsatzExportManager.PrepareFilter ERROR: " + ex.Message);
                throw ex;
            }
        }

        private void PrepareData(FilterItem filter, AbsatzplanExportFilterModus exportFilterMode, AbsatzplanUmsatzExportModus umsatzExportModus)
        {
            try
            {
                // Only LagerUmsatz uses the stock-movement queries; every other mode goes to the
                // VK queries, which also receive the mode itself.
                if(umsatzExportModus == AbsatzplanUmsatzExportModus.LagerUmsatz)
                    _historieWoche = HistorieData.GetLagerUmsatzWoche(_mandant.MainDevice.RealConnection(), _mandant.MainDevice.RealTransaction(), _mandant.Id, filter, exportFilterMode, _connId).ToList();
                else
                    _historieWoche = HistorieData.GetVKUmsatzWoche(_mandant.MainDevice.RealConnection(), _mandant.MainDevice.RealTransaction(), _mandant.Id, filter, exportFilterMode, umsatzExportModus, _connId).ToList();

                // The same mode test is repeated for the monthly data, so week and month always
                // come from the same kind of source.
                if (umsatzExportModus == AbsatzplanUmsatzExportModus.LagerUmsatz)
                    _historieMonat = HistorieData.GetLagerUmsatzMonat(_mandant.MainDevice.RealConnection(), _mandant.MainDevice.RealTransaction(), _mandant.Id, filter, exportFilterMode, _connId).ToList();
                else
                    _historieMonat = HistorieData.GetVKUmsatzMonat(_mandant.MainDevice.RealConnection(), _mandant.MainDevice.RealTransaction(), _mandant.Id, filter, exportFilterMode, umsatzExportModus, _connId).ToList();
            }
            catch (Exception ex)
            {
                _errors.Add(new ApplicationStateInfoItem(25020, "Fehler bei Datenaufbereitung: " + ex.Message, "AbsatzExportManager.PrepareData", ApplicationStateSeverity.Error));
                TraceLog.LogError("AbsatzExportManager.PrepareData ERROR: " + ex.Message);
                throw ex;
            }
        }

        /// <summary>
        /// Only references are assigned, so the XML serializes exactly the same HistorieItem lists
        /// that the CSV files are written from.
        /// </summary>
        private void PrepareXml(XmlExportConfigItem xmlExportConfig)
        {
            TraceLog.LogVerbose("AbsatzExportManager.PrepareXml BEGIN");
            try
            {
                // Konfiguration
                try
                {
                    _xmlExport.Config = xmlExportConfig;

                    // Daten
                    _xmlExport.HistorieWoche = _historieWoche;
                    _xmlExport.HistorieMonat = _historieMonat;
                }
                catch (Exception ex)
                {
                    _errors.Add(new ApplicationStateInfoItem(25020, "Fehler bei Datenaufbereitung: " + ex.Message, "AbsatzExportManager.PrepareXml", ApplicationStateSeverity.Error));
                    TraceLog.LogError("AbsatzExportManager.PrepareXml ERROR: " + ex.Message);
                    throw ex;
                }
            }
            finally
            {
                TraceLog.LogVerbose("AbsatzExportManager.PrepareXml END");
            }
        }


        /// <summary>
        /// Checks only that a zip name exists and needs no prior Prepare; a null or blank name adds
        /// an error and returns false.
        /// </summary>
        public bool Validate()
        {
            TraceLog.LogVerbose("AbsatzExportManager.Validate BEGIN");
            try
            {
                if (string.IsNullOrWhiteSpace(_filenameZipFile))
                {
                    _errors.Add(new ApplicationStateInfoItem(25020, "Fehler bei der Validierung: Dateiname wurde nicht angegeben!", "AbsatzExportManager.Validate", ApplicationStateSeverity.Error));
                    return false;
                }

                return true;
            }
            catch (Exception ex)
            {
                _errors.Add(new ApplicationStateInfoItem(25020, "Fehler bei Validierung: " + ex.Message, "AbsatzExportManager.Validate", ApplicationStateSeverity.Error));
                TraceLog.LogError("AbsatzExportManager.Validate ERROR " + ex.Message);
                throw ex;
            }
            finally
            {
                TraceLog.LogVerbose("AbsatzExportManager.Validate END");
            }
        }

        /// <summary>
        /// The order is required: the CSV and XML files must exist before CreateZipFile adds and
        /// deletes them, and the upload reads the finished zip. A failing step skips all later
        /// ones, files already written may stay in the temp folder, and the exception is only
        /// recorded in Errors, so callers must inspect Errors.
        /// </summary>
        public void Execute()
        {
            TraceLog.LogVerbose("AbsatzExportManager.Export BEGIN");
            try
            {
                // prepare csv export lines
                this.ExportHistorieWoche();
                this.ExportHistorieMonat();

                // erzeugt die Xml Datei
                ExportXml();

                // packt alles in eine ZIP Datei
                CreateZipFile();

                // ggf. die ZIP Datei in den Blob Storage kopieren
                PutFileToBlobStorage();
            }
            catch (Exception ex)
            {
                _errors.Add(new ApplicationStateInfoItem(25020, "Fehler beim Daten-Export: " + ex.Message, "AbsatzExportManager.Export", ApplicationStateSeverity.Error));
                TraceLog.LogError("AbsatzExportManager.Export ERROR: " + ex.Message);
            }
            finally
            {
                TraceLog.LogVerbose("AbsatzExportManager.Export END");
            }
        }

        private void ExportHistorieMonat()
        {
            try
            {
                // A leftover file from an earlier run with the same date-based name is removed
                // before writing.
                if (File.Exists(_fullfilenameHistorieMonat))
                    File.Delete(_fullfilenameHistorieMonat);

                using (StreamWriter writer = new StreamWriter(_fullfilenameHistorieMonat, false, Encoding.UTF8))
                {
                    writer.WriteLine(HeaderHistorie);
                    // Writes one line per HistorieItem below the header; an empty list yields a
                    // header-only file.
                    _historieMonat.ToList().ForEach(p => writer.WriteLine(p.ExportLine(ColumnSeparatorExport)));
                }
                TraceLog.LogVerbose(string.Format("AbsatzExportManager.ExportHistorieMonat - {0} Datensätze in CSV exportiert", _historieMonat.Count()));
            }
            catch (Exception ex)
            {
                TraceLog.LogError("AbsatzExportManager.ExportHistorieMonat ERROR: " + ex.Message);
                throw ex;
            }
            finally
            {
                TraceLog.LogVerbose("AbsatzExportManager.ExportHistorieMonat END");
            }
        }

        private void ExportHistorieWoche()
        {
            TraceLog.LogVerbose("AbsatzExportManager.ExportHistorieWoche BEGIN");
            try
            {
                if (File.Exists(_fullfilenameHistorieWoche))
                    File.Delete(_fullfilenameHistorieWoche);
                
                using (StreamWriter writer = new StreamWriter(_fullfilenameHistorieWoche, false, Encoding.UTF8))
                {
                    writer.WriteLine(HeaderHistorie);
                    _historieWoche.ForEach(p => writer.WriteLine(p.ExportLine(ColumnSeparatorExport)));
                }
                TraceLog.LogVerbose(string.Format("AbsatzExportManager.ExportHistorieWoche - {0} Datensätze in CSV exportiert", _historieWoche.Count()));
            }
            catch (Exception ex)
            {
                TraceLog.LogError("AbsatzExportManager.ExportHistorieWoche ERROR: " + ex.Message);
                throw ex;
            }
            finally
            {
                TraceLog.LogVerbose("AbsatzExportManager.ExportHistorieWoche END");
            }
        }

        private void ExportXml()
        {
            TraceLog.LogVerbose("AbsatzExportManager.ExportXml BEGIN");
            try
            {
                if (File.Exists(_fullfilenameXmlFile))
                    File.Delete(_fullfilenameXmlFile);

                // Serializes the whole XmlExportItem, that is the configuration plus both history
                // lists, as UTF-8.
                XmlSerializer serializer = new XmlSerializer(typeof(XmlExportItem));
                using (StreamWriter writer = new StreamWriter(_fullfilenameXmlFile, false, Encoding.UTF8))
                {
                    serializer.Serialize(writer, _xmlExport);
                }

                // The logged count is the sum of weekly and monthly items.
                TraceLog.LogVerbose(string.Format("AbsatzExportManager.ExportHistorieWoche - {0} Datensätze in XML exportiert", _historieWoche.Count() + _historieMonat.Count()));
            }
            catch (Exception ex)
            {
                TraceLog.LogError("AbsatzExportManager.ExportXml ERROR: " + ex.Message);
                throw ex;
            }
            finally
            {
                TraceLog.LogVerbose("AbsatzExportManager.ExportXml END");
            }
        }

        private void CreateZipFile()
        {
            TraceLog.LogVerbose("AbsatzExportManager.CreateZipFile BEGIN");
            try
            {
                if (File.Exists(_fullfilenameZipFile))
                    File.Delete(_fullfilenameZipFile);

                // Create mode builds a new archive. Each source file is added under its bare file
                // name and deleted right after, so a successful run leaves only the zip. A source
                // file that does not exist is silently left out.
                using (ZipArchive archive = ZipFile.Open(_fullfilenameZipFile, ZipArchiveMode.Create))
                {
                    if (File.Exists(_fullfilenameHistorieMonat))
                    {
                        archive.CreateEntryFromFile(_fullfilenameHistorieMonat, _filenameHistorieMonat);
                        File.Delete(_fullfilenameHistorieMonat);
                    }
                    if (File.Exists(_fullfilenameHistorieWoche))
                    {
                        archive.CreateEntryFromFile(_fullfilenameHistorieWoche, _filenameHistorieWoche);
                        File.Delete(_fullfilenameHistorieWoche);
                    }
                    if (File.Exists(_fullfilenameXmlFile))
                    {
                        archive.CreateEntryFromFile(_fullfilenameXmlFile, _filenameXmlFile);
                        File.Delete(_fullfilenameXmlFile);
                    }
                }
            }
            catch (Exception ex)
            {
                TraceLog.LogError("AbsatzExportManager.CreateZipFile ERROR: " + ex.Message);
                throw ex;
            }
            finally
            {
                TraceLog.LogVerbose("AbsatzExportManager.CreateZipFile END");
            }
        }

        /// <summary>
        /// Without a context it returns early, so the zip stays in the temp folder and
        /// ExportBlobZipFilename remains null.
        /// </summary>
        private void PutFileToBlobStorage()
        {
            TraceLog.LogVerbose("AbsatzExportManager.PutFileToBlobStorage BEGIN");
            try
            {
                if ((object)_context == null)
                    return;

                BlobProvider1 blob1 = new BlobProvider1(_mandant);
                BlobProvider2 blob2 = new BlobProvider2(_mandant, _context);

                string path = blob1.GetBlobPath(true);

                if (File.Exists(_fullfilenameZipFile))
                {
                    byte[] bytes = File.ReadAllBytes(_fullfilenameZipFile);
                    // The blob is named after the local zip file, and the local copy is deleted
                    // only after the upload call returns.
                    blob2.PutBlobToBlobStorage(bytes, Path.GetFileName(_fullfilenameZipFile), true, false, 1);
                    // delete file
                    File.Delete(_fullfilenameZipFile);
                }
                // This is set whenever a context is present, whether or not a zip file existed to
                // upload.
                _blobfilenameZipFile = _filenameZipFile;
            }
            catch (Exception ex)
            {
                TraceLog.LogError("AbsatzExportManager.PutFileToBlobStorage ERROR: " + ex.Message);
                throw ex;
            }
            finally
            {
                TraceLog.LogVerbose("AbsatzExportManager.PutFileToBlobStorage END");
            }
        }
        #endregion
    }
}
