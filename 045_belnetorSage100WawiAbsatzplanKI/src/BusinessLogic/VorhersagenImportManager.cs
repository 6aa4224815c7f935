/*
 * Downloads a forecast file from the mandant-specific blob storage path, parses it as CSV or XML
 * into one VorhersageImportItem with one sub-item per forecast row, and writes that item to the
 * database. Callers use the three-argument constructor, may call Validate, then call Prepare to
 * download and parse, and then Éxecute to insert. Prepare replaces _vorhersageImport through
 * PrepareCSV or PrepareXml, and Éxecute reads it, so Éxecute only stores parsed data if Prepare
 * ran first. Failures are traced and rethrown, and Validate also records them in Errors.
 */
using belnetor.AbsatzplanKI;
using belnetor.AbsatzplanKI.Data;
using belnetor.AbsatzplanKI.Entities;
using belnetor.Sage100.Integration;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Logging;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Shared.RealTimeData;
using Renlarex.Shared.RealTimeData.Common;
using System;
using System.Data.SqlTypes;
using System.IO;
using System.Text;
using System.Xml.Serialization;

namespace belnetor.Sage100.Wawi.AbsatzplanKI.BusinessLogic
{
    public class VorhersagenImportManager
    {
        // Fields 
        #region Field-Definitions
        #region Private
        private Renlarex.OfficeLine.Engine.Mandant _mandant;
        private Renlarex.Shared.RealTimeData.Common.ApplicationContext _context;
        /// <summary>
        /// Holds the messages that Validate adds; it stays null when the parameterless constructor
        /// is used.
        /// </summary>
        private ApplicationStateInfo _errors;
        /// <summary>
        /// The import header and its sub-items, built by PrepareCSV or PrepareXml and handed to the
        /// database by Éxecute.
        /// </summary>
        private VorhersageImportItem _vorhersageImport;
        /// <summary>
        /// May include a directory: only the file name part is used as the blob name, while the
        /// whole value drives the extension check and, for CSV, the import type.
        /// </summary>
        private string _filenameVorhersage;
        #endregion
        #endregion

        // Properties
        #region Property-Definitions 

        #region Public
        /// <summary>
        /// Benötigter Zugriff von Aufrufer ums sich die Errors abholen zu können
        /// </summary>
        public ApplicationStateInfo Errors
        {
            // Returns null for an instance built with the parameterless constructor, because only
            // the other constructors create the collection.
            get { return _errors; }
        }
        #endregion

        #endregion

        /// <summary>
        /// Standard Konstruktor
        /// </summary>
        public VorhersagenImportManager()
        {
        }

        /// <summary>
        /// Konstruktor mit Mandant und Context
        /// </summary>
        /// <param name="mandant">Aktueller Mandant</param>
        /// <param name="context">Ausführungslaufzeitinformationen</param>
        public VorhersagenImportManager(Mandant mandant, ApplicationContext context)
        {
            this._mandant = mandant;
            this._context = context;
            this._errors = new ApplicationStateInfo();
        }

        /// <summary>
        /// Konstuktor für Import
        /// </summary>
        /// <param name="mandant">Mandant</param>
        /// <param name="context">Context</param>
        /// <param name="filename">xml-Dateiname</param>
        public VorhersagenImportManager(Mandant mandant, ApplicationContext context, string filename)
        {
            this._mandant = mandant;
            this._context = context;
            this._errors = new ApplicationStateInfo();
            // Gives Éxecute an empty item to insert even when Prepare recognises neither
            // extension.
            this._vorhersageImport = new VorhersageImportItem();
            this._filenameVorhersage = filename;
        }

        #region Methods 
        /// <summary>
        /// Prüft den Absatzimport auf Richtigkeit
        /// </summary>
        public bool Validate()
        {
            TraceLog.LogVerbose("VorhersagenImportManager.Validate BEGIN");
            try
            {
                // Only the presence of a file name is checked; a whitespace-only name counts as
                // missing and is reported with code 25020.
                if (string.IsNullOrWhiteSpace(this._filenameVorhersage))
                {
                    this._errors.Add(new Renlarex.OfficeLine.Shared.ApplicationStateInfoItem(25020,
                            "Fehler bei der Validierung: Dateiname wurde nicht angegeben!",
                            "VorhersagenImportManager.Validate",
                            Renlarex.OfficeLine.Shared.ApplicationStateSeverity.Error));
                    return false;
                }

                return true;
            }
            catch (Exception x)
            {
                // The same code 25020 is used for unexpected exceptions, which are also logged and
                // rethrown.
                this._errors.Add(new Renlarex.OfficeLine.Shared.ApplicationStateInfoItem(25020,
                        "Fehler bei der Import-Validierung: " + x.Message,
                        "VorhersagenImportManager.Validate",
                        Renlarex.OfficeLine.Shared.ApplicationStateSeverity.Error));
                TraceLog.LogError("AbsatzExportManager.Validate ERROR " + x.Message);
                throw x;
            }
            finally
            {
                TraceLog.LogVerbose("VorhersagenImportManager.Validate END");
            }
        }

        /// <summary>
        /// Used with StringSplitOptions.None, so an empty field between two semicolons is kept and
        /// later fields stay in their column positions.
        /// </summary>
        private readonly string[] ColumnSeparatorImport = new string[1] { ";" };

        /// <summary>
        /// importTyp matters only for XML files; for CSV the type is taken from the file name
        /// instead.
        /// </summary>
        public void Prepare(string importTyp = null)
        {
            TraceLog.LogVerbose("VorhersagenImportManager.Prepare BEGIN");
            try
            {
                var blobProvider = new BlobStorage.BlobProvider2(_mandant, _context);
                // The blob is always read from the mandant-specific path. If it does not exist,
                // BlobProvider2 returns an empty stream at position 0, so a CSV import yields a
                // header with no sub-items.
                var memoryStream = blobProvider.GetStreamFromBlobStorage(Path.GetFileName(_filenameVorhersage), true);
                // The extension test ignores case. For any other extension nothing is prepared and
                // _vorhersageImport keeps whatever it held before.
                if (string.Equals(_filenameVorhersage.Right(4), ".csv", StringComparison.OrdinalIgnoreCase)) PrepareCSV(memoryStream);
                // Both checks run, but a name ends in only one of the two extensions, so at most
                // one parser runs.
                if (string.Equals(_filenameVorhersage.Right(4), ".xml", StringComparison.OrdinalIgnoreCase)) PrepareXml(memoryStream, importTyp);
            }
            catch (Exception x)
            {
                TraceLog.LogError("VorhersagenImportManager.Prepare ERROR: " + x.Message);
                throw x;
            }
            finally
            {
                TraceLog.LogVerbose("VorhersagenImportManager.Prepare END");
            }
        }

        /// <summary>
        /// Vorbereiten der Absatzelemente vom Reader
        /// </summary>
        private void PrepareCSV(MemoryStream memoryStream)
        {
            try
            {
                // The returned number becomes the ImportId of the new item, and every sub-item
                // copies it. For CSV it is fetched before the file is read.
                int imporTan = _mandant.MainDevice.GetTan("abaArtikelPlanVorhersagenImport", _mandant.Id, 1);
                // For example, "Forecast_week.csv" becomes "Forecast_week", which GetImportTyp
                // maps to "w".
                _vorhersageImport = new VorhersageImportItem(_mandant.Id, imporTan, DateTime.Now,
                    _mandant.Benutzer.Name, GetImportTyp(Path.GetFileNameWithoutExtension(_filenameVorhersage)));

                // Disposing the reader also disposes the memory stream, so the stream cannot be
                // read again afterwards.
                using (StreamReader sr = new StreamReader(memoryStream, Encoding.UTF8))
                {
                    int Counter = 0;
                    string Line = string.Empty;
                    while ((Line = sr.ReadLine()) != null)
                    {
                        Counter++;
                        // The first line is skipped whatever it holds. If the file has no header,
                        // its first data row is lost.
                        if (Counter == 1)
                        {
                            //Skip Column-Headings
                        }
                        else
                        {
                            // An empty line still produces one sub-item, because Split returns a
                            // single empty field for it.
                            var split = Line.Split(ColumnSeparatorImport, StringSplitOptions.None);
                            VorhersageImportSubItem vorhersageSubItem = new VorhersageImportSubItem(_vorhersageImport.Mandant, _vorhersageImport.ImportId);
                            int column = 0;
                            foreach (var item in split)
                            {
                                column++;
                                // The 1-based field position is cast to the column enum. A
                                // position with no matching case is ignored, so extra trailing
                                // fields are dropped.
                                var columnEnum = (abaEnum.AbsatzplanVorhersageColumns)column;
                                switch (columnEnum)
                                {
                                    case abaEnum.AbsatzplanVorhersageColumns.ID: vorhersageSubItem.Id = ConversionHelper.ToInt32(item); break;
                                    case abaEnum.AbsatzplanVorhersageColumns.Date: vorhersageSubItem.Date = ConversionHelper.ToDateTime(item); break;
                                    case abaEnum.AbsatzplanVorhersageColumns.Vorhersage:
                                        // Dots are replaced by commas before conversion, so
                                        // "12.345678" reaches ToDecimal as "12,345678". The result
                                        // is rounded to four places with Math.Round's default
                                        // to-even rule, e.g. 12.345678 becomes 12.3457 and 1.23445
                                        // becomes 1.2344.
                                        vorhersageSubItem.Vorhersage = Math.Round(ConversionHelper.ToDecimal(item.Replace(".", ",")), 4);
                                        // Only the upper bound is capped. A negative value below
                                        // SqlMoney.MinValue is not clamped.
                                        if (vorhersageSubItem.Vorhersage > (decimal)SqlMoney.MaxValue) { vorhersageSubItem.Vorhersage = (decimal)SqlMoney.MaxValue; }
                                        break;
                                    // The sequence "@#@" in an article number is turned into "_",
                                    // for example "A@#@100" becomes "A_100". The XML path does the
                                    // same.
                                    case abaEnum.AbsatzplanVorhersageColumns.Artikelnummer: vorhersageSubItem.Artikelnummer = ConversionHelper.ToString(item).Replace("@#@", "_"); break;
                                    case abaEnum.AbsatzplanVorhersageColumns.AuspraegungsID: vorhersageSubItem.AuspraegungsID = ConversionHelper.ToInt32(item); break;
                                    // Each model column below follows the same pattern:
                                    // dot-to-comma replacement, rounding to four places, and
                                    // capping at SqlMoney.MaxValue.
                                    case abaEnum.AbsatzplanVorhersageColumns.EnsembleMean:
                                        vorhersageSubItem.EnsembleMean = Math.Round(ConversionHelper.ToDecimal(item.Replace(".", ",")), 4);
                                        if (vorhersageSubItem.EnsembleMean > (decimal)SqlMoney.MaxValue) { vorhersageSubItem.EnsembleMean = (decimal)SqlMoney.MaxValue; }
                                        break;
                                    case abaEnum.AbsatzplanVorhersageColumns.ARIMA:
                                        vorhersageSubItem.ARIMA = Math.Round(ConversionHelper.ToDecimal(item.Replace(".", ",")), 4);
                                        if (vorhersageSubItem.ARIMA > (decimal)SqlMoney.MaxValue) { vorhersageSubItem.ARIMA = (decimal)SqlMoney.MaxValue; }
                                        break;
                                    case abaEnum.AbsatzplanVorhersageColumns.SARIMAX:
                                        vorhersageSubItem.SARIMAX = Math.Round(ConversionHelper.ToDecimal(item.Replace(".", ",")), 4);
                                        if (vorhersageSubItem.SARIMAX > (decimal)SqlMoney.MaxValue) { vorhersageSubItem.SARIMAX = (decimal)SqlMoney.MaxValue; }
                                        break;
                                    case abaEnum.AbsatzplanVorhersageColumns.HWES:
                                        vorhersageSubItem.HWES = Math.Round(ConversionHelper.ToDecimal(item.Replace(".", ",")), 4);
                                        if (vorhersageSubItem.HWES > (decimal)SqlMoney.MaxValue) { vorhersageSubItem.HWES = (decimal)SqlMoney.MaxValue; }
                                        break;
                                    case abaEnum.AbsatzplanVorhersageColumns.XGB:
                                        vorhersageSubItem.XGB = Math.Round(ConversionHelper.ToDecimal(item.Replace(".", ",")), 4);
                                        if (vorhersageSubItem.XGB > (decimal)SqlMoney.MaxValue) { vorhersageSubItem.XGB = (decimal)SqlMoney.MaxValue; }
                                        break;
                                    case abaEnum.AbsatzplanVorhersageColumns.DeepLearning:
                                        vorhersageSubItem.DeepLearning = Math.Round(ConversionHelper.ToDecimal(item.Replace(".", ",")), 4);
                                        if (vorhersageSubItem.DeepLearning > (decimal)SqlMoney.MaxValue) { vorhersageSubItem.DeepLearning = (decimal)SqlMoney.MaxValue; }
                                        break;
                                }
                            }
                            // Every line after the header is added, even if it has fewer fields;
                            // the missing columns keep the values the sub-item constructor gave
                            // them.
                            _vorhersageImport.ImportSubItems.Add(vorhersageSubItem);
                        }
                    }
                }
            }
            catch (Exception x)
            {
                TraceLog.LogError("VorhersagenImportManager.PrepareCSV ERROR: " + x.Message);
                throw x;
            }
        }

        private void PrepareXml(MemoryStream memoryStream, string importTyp)
        {
            try
            {
                XmlSerializer serializer = new XmlSerializer(typeof(XmlImportItem));
                XmlImportItem xmlImportItem = new XmlImportItem();
                using (StreamReader sr = new StreamReader(memoryStream, Encoding.UTF8))
                {
                    // A malformed or empty XML stream makes Deserialize throw, and the exception
                    // is logged and rethrown below.
                    xmlImportItem = (XmlImportItem)serializer.Deserialize(sr);
                }
                // Unlike the CSV path, the number is fetched only after deserialisation has
                // succeeded.
                var imporTan = _mandant.MainDevice.GetTan("abaArtikelPlanVorhersagenImport", _mandant.Id, 1);
                // The import type is the caller's argument and is stored unchanged, not derived
                // from the file name.
                _vorhersageImport = new VorhersageImportItem(_mandant.Id, imporTan, DateTime.Now, _mandant.Benutzer.Name, importTyp);
                // Only "w" and "m" select a prediction list. For any other value, including null,
                // "d" or "y", the item keeps zero sub-items.
                if (importTyp == "w") ConvertXmlImportPredictionsToVorhersageItems(xmlImportItem.XmlImportPredictionsWeek);
                if (importTyp == "m") ConvertXmlImportPredictionsToVorhersageItems(xmlImportItem.XmlImportPredictionsMonth);
            }
            catch (Exception x)
            {
                TraceLog.LogError("VorhersagenImportManager.PrepareXml ERROR: " + x.Message);
                throw x;
            }
        }


        /// <summary>
        /// Import der Vorhersagen in DB-Core
        /// </summary>
        public void Éxecute()
        {
            TraceLog.LogVerbose("VorhersagenImportManager.Import BEGIN");
            try
            {
                // The insert uses the main device's current connection and whatever transaction
                // RealTransaction returns.
                VorhersageData.Insert(_mandant.MainDevice.RealConnection(), _mandant.MainDevice.RealTransaction(), _vorhersageImport);
            }
            catch (Exception x)
            {
                TraceLog.LogError("VorhersagenImportManager.Import ERROR: " + x.Message);
                throw x;
            }
            finally
            {
                TraceLog.LogVerbose("VorhersagenImportManager.Import END");
            }
        }

        private string GetImportTyp(string filename)
        {
            // Falls back to "x" when the name contains none of the keywords.
            string importTyp = abaConstants.VorhersageImportTyp.None;
            // Upper-casing makes the match case-insensitive. The checks run in the order DAY,
            // WEEK, MONTH, YEAR and the first hit wins, so "WEEKDAY_export" yields "d".
            if (filename.ToUpper().Contains("DAY")) return abaConstants.VorhersageImportTyp.Day;
            else if (filename.ToUpper().Contains("WEEK")) return abaConstants.VorhersageImportTyp.Week;
            else if (filename.ToUpper().Contains("MONTH")) return abaConstants.VorhersageImportTyp.Month;
            else if (filename.ToUpper().Contains("YEAR")) return abaConstants.VorhersageImportTyp.Year;
            else return importTyp;
        }

        /// <summary>
        /// Caps values above SqlMoney.MaxValue (922,337,203,685,477.5807). Lower values pass
        /// through unchanged, and nothing is rounded.
        /// </summary>
        private decimal CheckSQLMoneyMaxValue(decimal input)
        {
            decimal returnValue = input;
            if (input > (decimal)SqlMoney.MaxValue) { returnValue = (decimal)SqlMoney.MaxValue; }
            return returnValue;
        }

        private void ConvertXmlImportPredictionsToVorhersageItems(System.Collections.Generic.List<XmlImportPredictionElement> xmlImportPredictions)
        {
            try
            {
                // If the chosen list is null, the loop throws a NullReferenceException, which is
                // logged and rethrown.
                foreach (var item in xmlImportPredictions)
                {
                    // XML values go to ToDecimal without dot-to-comma replacement or rounding.
                    // Unlike CSV rows, they also fill BestesModell and GAM.
                    var vorhersageItem = new VorhersageImportSubItem(_vorhersageImport.Mandant, _vorhersageImport.ImportId)
                    {
                        Id = ConversionHelper.ToInt32(item.index),
                        Date = ConversionHelper.ToDateTime(item.Date),
                        Vorhersage = CheckSQLMoneyMaxValue(ConversionHelper.ToDecimal(item.Vorhersage)),
                        Artikelnummer = ConversionHelper.ToString(item.Artikelnummer).Replace("@#@", "_"),
                        AuspraegungsID = ConversionHelper.ToInt32(item.AuspraegungsID),
                        ARIMA = CheckSQLMoneyMaxValue(ConversionHelper.ToDecimal(item.ARIMA)),
                        SARIMAX = CheckSQLMoneyMaxValue(ConversionHelper.ToDecimal(item.SARIMAX)),
                        EnsembleMean = CheckSQLMoneyMaxValue(ConversionHelper.ToDecimal(item.Ensemble_Mean)),
                        HWES = CheckSQLMoneyMaxValue(ConversionHelper.ToDecimal(item.HWES)),
                        XGB = CheckSQLMoneyMaxValue(ConversionHelper.ToDecimal(item.XGB)),
                        DeepLearning = CheckSQLMoneyMaxValue(ConversionHelper.ToDecimal(item.Deep_Learning)),
                        BestesModell = ConversionHelper.ToString(item.Bestes_Modell),
                        GAM = CheckSQLMoneyMaxValue(ConversionHelper.ToDecimal(item.GAM))
                    };
                    _vorhersageImport.ImportSubItems.Add(vorhersageItem);
                }
            }
            catch (Exception x)
            {
                TraceLog.LogError("VorhersagenImportManager.ConvertXmlImportPredictionsToVorhersageItems ERROR: " + x.Message);
                throw x;
            }
        }

        #endregion
    }
}
