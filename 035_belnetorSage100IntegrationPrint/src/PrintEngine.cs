/*
 * Prints and exports documents through a report viewer, either from a stored print process found
 * by number or by document code and variant, or from a direct report configuration. On the process
 * path, each print document in the process gets a per-user printer setup and a DruckConfig, the
 * shared parameter list is enriched, print marks are saved, and the work goes to PrintReport or
 * ExportReport. Those two merge default parameters and call Print, which runs the viewer on a
 * separate STA thread and waits for it. After the documents, warehouse reports can follow when the
 * document type books stock and its warehouse job has open bookings. Other members keep
 * per-instance state (connection id, info-print id and date, table item index, print counter, used
 * sub data sources) used to name, clear and fill temporary print tables.
 */
using System.Collections.Generic;
using System.Linq;
using System;
using Renlarex.OfficeLine.Shared.Rtd;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared.ServerConfiguration;
using Renlarex.OfficeLine.Wawi.Tools;
using belnetor.Sage100.Integration.Logging;
using Renlarex.Shared.ApplicationServer;
using Renlarex.Shared.RealTimeData.Common;
using Renlarex.Shared.RealTimeData.Common.Enumerations;
using Renlarex.Shared.ReportViewerControl;
using belnetor.Sage100.Integration.Print;
using System.Data;
using belnetor.Sage100.Integration.Print.Data;
using belnetor.Sage100.Integration.Print.Services;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration;
using belnetor.Shared;
using belnetor.Shared.Data;
using Renlarex.Core.Tools;

namespace belnetor.Sage100.Integration.Print
{
    public class PrintEngine
    {
        /// <summary>
        /// Table item index handed to PrintEngineData.AddMainDataSet; only the parameterized
        /// constructor sets it.
        /// </summary>
        private int _currentTableItemIndex;
        /// <summary>
        /// Vorbereitung eines Zwischendruck Informationsdruck falls true
        /// </summary>
        private bool _prepareInfoDruck;

        /// <summary>
        /// Names of print data sources, in the "dts…EK/VK" form, collected by AddUseDatasources
        /// without duplicates; only the parameterized constructor creates the list, so after the
        /// parameterless constructor it stays null.
        /// </summary>
        private List<string> _usedSubDataSources;
        public int CurrentTableItemIndex { get { return _currentTableItemIndex; } }
        public bool IstPrepareInfodruck { get { return _prepareInfoDruck; } }
        public List<string> UsedSubDataSources { get { return _usedSubDataSources; } }

        /// <summary>
        /// Connection id that scopes the temporary print table rows in ClearPrintTableData and
        /// UpdatePrintTableData.
        /// </summary>
        private int _connectionID;
        public int ConnectionID { get { return _connectionID; } }
        /// <summary>
        /// Info-print id passed to UpdatePrintTableData and AddMainDataSet.
        /// </summary>
        private int _infodruckID;
        public int InfodruckID { get { return _infodruckID; } }
        /// <summary>
        /// Info-print date passed only to AddMainDataSet.
        /// </summary>
        private DateTime _infodruckDatum;
        public DateTime InfodruckDatum { get { return _infodruckDatum; } }
        /// <summary>
        /// Running print counter advanced by NextDruckIndex.
        /// </summary>
        private int _druckIndex;
        public int DruckIndex { get { return _druckIndex; } }

        /// <summary>
        /// Leaves every field at its default, with no used-data-source list.
        /// </summary>
        public PrintEngine() { }
        /// <summary>
        /// Stores the context for the temporary-table methods; none of these values affect the
        /// print and export paths.
        /// </summary>
        public PrintEngine(int ConnectionID, int InfodruckID, DateTime InfodruckDatum, int currentTableItemIndex, bool prepareInfoDruck)
        {
            this._connectionID = ConnectionID;
            this._infodruckID = InfodruckID;
            this._infodruckDatum = InfodruckDatum;
            this._currentTableItemIndex = currentTableItemIndex;
            this._prepareInfoDruck = prepareInfoDruck;
            // Starting at zero makes the first NextDruckIndex call return 1.
            _druckIndex = 0;
            // The field is always null at this point in a new instance, so the list is always
            // created here.
            if (_usedSubDataSources == null)
                _usedSubDataSources = new List<string>();
        }

        #region internal private
        /// <summary>
        /// Parameter welche immer übergeben werden müssen
        /// </summary>
        /// <param name="config"></param>
        /// <returns></returns>
        private NamedParameters GetDefaultNamedParameters(DruckConfig config)
        {

            // Builds a new list on each call; every value is a string, including Long and Bool
            // parameters, so the viewer gets text such as "false" or "-1".
            var result = new NamedParameters();
            // Sprache
            result.Add(new NamedParameter { Name = "$Language", DataType = DataTypeSimple.String, Value = config.Language });

            // Default printing is never suppressed by this list.
            result.Add(new NamedParameter { Name = "$SuppressDefaultPrint", DataType = DataTypeSimple.Bool, Value = "false" });
            // The three printer names come from the config as given; PrintProzess has already
            // replaced them with an explicit printer when one was passed.
            result.Add(new NamedParameter { Name = "$StandardPrinter", DataType = DataTypeSimple.String, Value = config.Printer });
            result.Add(new NamedParameter { Name = "$PaperBin2Printer", DataType = DataTypeSimple.String, Value = config.Printer2 });
            result.Add(new NamedParameter { Name = "$PaperBin3Printer", DataType = DataTypeSimple.String, Value = config.Printer3 });

            // Paper bin numbers are passed on without any check of their range.
            result.Add(new NamedParameter { Name = "$PaperBin1", DataType = DataTypeSimple.Long, Value = config.Papierschacht1 });
            result.Add(new NamedParameter { Name = "$PaperBin2", DataType = DataTypeSimple.Long, Value = config.Papierschacht2 });
            result.Add(new NamedParameter { Name = "$PaperBin3", DataType = DataTypeSimple.Long, Value = config.Papierschacht3 });
            // Kopie true becomes "-1" and false becomes "0", so the copy marker follows the -1/0
            // boolean style of the other parameters.
            result.Add(new NamedParameter { Name = "rpKopieText", DataType = DataTypeSimple.Long, Value = config.Kopie ? "-1" : "0" });
            // Quantity as text, e.g. 1 becomes "1"; the process path always sets 1 because it
            // prints each copy as its own job.
            result.Add(new NamedParameter { Name = "$Copies", DataType = DataTypeSimple.Long, Value = config.Quantity.ToString() });

            // Added only when a variant is present; after PrepareParameters the variant equals the
            // resolved report name, so on that path it is present whenever the report name is not
            // blank.
            if (!string.IsNullOrWhiteSpace(config.Variante))
                result.Add(new NamedParameter { Name = "Variante", DataType = DataTypeSimple.String, Value = ConversionHelper.ToString(config.Variante) });
            return result;
        }
        #endregion

        #region Methods / Druckprozess / Report
        /// <summary>
        /// Druck eines Belegs anhand eines definierten Druckprozesses
        /// </summary>
        /// <param name="man">Mandanten Instanz</param>
        /// <param name="typ">Typ des Druckprozesses</param>
        /// <param name="druckprozess">Druckprozess welcher ausgeführt werden soll</param>
        /// <param name="benutzer">Aktuell eingeloggter Benutzer</param>
        /// <param name="prms">Parameter welcher dem ReportViewer mitgeliefert werden muss</param>
        /// <param name="supressPreview">Vorschau unterdrücken</param>
        /// <param name="printer">Drucker welcher verwendet werden soll, anstatt der Standarddruckers</param>
        /// <returns>True wenn erfolgreich</returns>
        public bool PrintDruckProzess(Mandant man, DruckProcessTyp typ, int druckprozess, string benutzer, NamedParameters prms, BerichtTyp? berichtTyp = null, bool supressPreview = false, string printer = null, DruckConfigLager druckConfigLager = null)
        {
            // Looks up the process by its number, optionally narrowed by report type; a null
            // result means no matching process.
            var druckProcess = DruckProcessData.GetDruckprozess(man, typ, druckprozess, berichtTyp);
            if (druckProcess == null)
            {
                TraceLog.LogWarning("Kein Druckprozess '{0}' definiert", druckprozess);
                return false;
            }
            // Hands off with the caller's parameter list, which PrintProzess then extends in
            // place.
            return PrintProzess(man, druckProcess, benutzer, prms, supressPreview, printer, druckConfigLager);
        }

        /// <summary>
        /// Druck eines Belegs im Report, mit den Standardeinstellungen
        /// </summary>
        /// <param name="man">Mandanten Instanz</param>
        /// <param name="typ">Typ des Druckprozesses</param>
        /// <param name="belegkennzeichen">Belegkennzeichen des Dokuments</param>
        /// <param name="druckvariante">nach welche Druckprozessvariante soll gesucht werden (kann Leer sein)</param>
        /// <param name="benutzer">Aktuell eingeloggter Benutzer</param>
        /// <param name="prms">Parameter welcher dem ReportViewer mitgeliefert werden muss</param>
        /// <param name="supressPreview">Vorschau unterdrücken</param>
        /// <param name="printer">Drucker welcher verwendet werden soll, anstatt der Standarddruckers</param>
        /// <returns>True wenn erfolgreich</returns>
        public bool PrintDruckProzessStandard(Mandant man, DruckProcessTyp typ, string belegkennzeichen, string druckvariante, string benutzer, NamedParameters prms, BerichtTyp? berichtTyp = null, bool supressPreview = false, string printer = null, DruckConfigLager druckConfigLager = null)
        {
            // Looks up the standard process for the document code; the variant may be empty, and
            // the lookup decides how that is matched.
            var druckProcess = DruckProcessData.GetDruckprozessStandard(man, typ, belegkennzeichen, druckvariante, berichtTyp);
            if (druckProcess == null)
            {
                // The type is cast to short so the log shows its stored number.
                TraceLog.LogWarning("Kein Standard-Druckprozess definiert für Typ '{0}' und Belegkennzeichen '{1}'", (short)typ, belegkennzeichen);
                return false;
            }

            // Same hand-off as PrintDruckProzess, so both entry points share the per-document
            // printing rules.
            return PrintProzess(man, druckProcess, benutzer, prms, supressPreview, printer, druckConfigLager);
        }

        /// <summary>
        /// Druck eines Berichtes
        /// </summary>
        /// <param name="man">Mandanten Instanz</param>
        /// <param name="config">Konfiguration des Drucks</param>
        /// <param name="prms">Parameter welcher dem ReportViewer mitgeliefert werden muss</param>
        /// <param name="appId">ApplicationId, App.Designer, App.Formular, etc.</param>
        /// <returns>True wenn erfolgreich</returns>
        public bool PrintReport(Mandant man, DruckConfig config, NamedParameters prms, string appId = "Abf")
        {
            // Returns false without printing only when all three printers carry the e-mail marker
            // name; if one or two do, printing goes ahead.
            if (config.Printer == "<Sage 100 E-Mail>" && config.Printer2 == "<Sage 100 E-Mail>" && config.Printer3 == "<Sage 100 E-Mail>") return false;

            // Resolves config.Report and config.Variante and upserts the default parameters into
            // prms, which is the list Print then reads.
            var prmsCopy = PrepareParameters(man, config, prms);
            // WaitForPrintCommand is set only on this print path; ExportReport leaves the viewer
            // at its defaults.
            var report = new ReportViewerViewModel { WaitForPrintCommand = true };
            report.OnError += (s, e) => TraceLog.LogError("Error by printing: {0}", e.Value);
            report.OnPrinting += (s, e) => TraceLog.LogVerbose("Printing...");
            // The viewer's result becomes this method's result.
            return Print(man, report, config, prms, appId);
        }

        /// <summary>
        /// Export eines Belegs anhand eines definierten Druckprozesses
        /// </summary>
        /// <param name="man">Mandanten Instanz</param>
        /// <param name="typ">Typ des Druckprozesses</param>
        /// <param name="druckprozess">Druckprozess welcher ausgeführt werden soll</param>
        /// <param name="benutzer">Aktuell eingeloggter Benutzer</param>
        /// <param name="prms">Parameter welcher dem ReportViewer mitgeliefert werden muss</param>
        /// <returns>True wenn erfolgreich</returns>
        public bool ExportDruckProzess(Mandant man, DruckProcessTyp typ, int druckprozess, string benutzer, string exportPath, string filename, string fileFormat, NamedParameters prms, BerichtTyp? berichtTyp = null, DruckConfigLager druckConfigLager = null)
        {
            // Same process lookup as PrintDruckProzess, for export to files.
            var druckProcess = DruckProcessData.GetDruckprozess(man, typ, druckprozess, berichtTyp);
            if (druckProcess == null)
            {
                TraceLog.LogWarning("Kein Druckprozess '{0}' definiert", druckprozess);
                return false;
            }

            // ExportProzess builds one file per print document under exportPath.
            return ExportProzess(man, druckProcess, benutzer, exportPath, filename, fileFormat, prms, druckConfigLager);
        }

        /// <summary>
        /// Export eines Belegs im Report, mit den Standardeinstellungen
        /// </summary>
        /// <param name="man">Mandanten Instanz</param>
        /// <param name="typ">Typ des Druckprozesses</param>
        /// <param name="belegkennzeichen">Belegkennzeichen des Dokuments</param>
        /// <param name="druckvariante">nach welche Druckprozessvariante soll gesucht werden (kann Leer sein)</param>
        /// <param name="benutzer">Aktuell eingeloggter Benutzer</param>
        /// <param name="prms">Parameter welcher dem ReportViewer mitgeliefert werden muss</param>
        /// <returns>True wenn erfolgreich</returns>
        public bool ExportDruckProzessStandard(Mandant man, DruckProcessTyp typ, string belegkennzeichen, string druckvariante, string benutzer, string exportPath, string filename, string fileFormat,NamedParameters prms, BerichtTyp? berichtTyp = null, DruckConfigLager druckConfigLager = null)
        {
            // Same standard lookup as PrintDruckProzessStandard, for export to files.
            var druckProcess = DruckProcessData.GetDruckprozessStandard(man, typ, belegkennzeichen, druckvariante, berichtTyp);
            if (druckProcess == null)
            {
                TraceLog.LogWarning("Kein Standard-Druckprozess definiert für Typ '{0}' und Belegkennzeichen '{1}'", (short)typ, belegkennzeichen);
                return false;
            }

            // Same export hand-off as ExportDruckProzess.
            return ExportProzess(man, druckProcess, benutzer, exportPath, filename, fileFormat, prms, druckConfigLager);
        }

        /// <summary>
        /// Export eines Berichtes
        /// </summary>
        /// <param name="man">Mandanten Instanz</param>
        /// <param name="config">Konfiguration des Drucks</param>
        /// <param name="prms">Parameter welcher dem ReportViewer mitgeliefert werden muss</param>
        /// <param name="appId">ApplicationId, App.Designer, App.Formular, etc.</param>
        /// <returns>True wenn erfolgreich</returns>
        public bool ExportReport(Mandant man, DruckConfig config, NamedParameters prms, string appId = "Abf")
        {
            // Same parameter preparation as PrintReport, but without the e-mail printer check and
            // without the extra logging handlers.
            var prmsCopy = PrepareParameters(man, config, prms);
            var report = new ReportViewerViewModel();
            // Print writes the file because ExportProzess and ExportLagerbericht set
            // ExportPdfFileName.
            return Print(man, report, config, prms, appId);
        }

        /// <summary>
        /// Aktuelle Druckprozedur
        /// </summary>
        /// <param name="man">Mandanten Instanz</param>
        /// <param name="druckProcess">Aktueller Druckprozess</param>
        /// <param name="benutzer">Eingeloggter Benutzer</param>
        /// <param name="prms">Drucktabelle Parameter</param>
        /// <param name="supressPreview">Vorschau unterdrücken</param>
        /// <returns>True wenn erfolgreich</returns>
        public bool PrintProzess(Mandant man, DruckProcess druckProcess, string benutzer, NamedParameters prms, bool supressPreview = false, string printer = null, DruckConfigLager druckConfigLager = null)
        {
            // A null process gives false before any parameter is read.
            if (druckProcess == null) return false;

            // The caller must supply "BelegHandle"; its value is the document id used for print
            // marks and warehouse reports.
            var belId = prms.TryGetItem("BelegHandle").Value.ToInt32();
            // Without an "Erfassungsart" parameter the value 0 is used; ValidateLagerberichte
            // returns false for any value other than Verkauf or Einkauf.
            var erfassungsart = (Erfassungsart)(prms.Any(p => p.Name == "Erfassungsart") ? prms.TryGetItem("Erfassungsart").Value.ToInt16() : (short)0);
            // Null when the caller gave no "rpKopieText", which switches the copy rule below.
            var kopieText = prms.TryGetItem("rpKopieText")?.Value;
            // Print documents are handled in the order the process lists them, and each one gets
            // its own user setup, copies and printed mark.
            foreach (var druckBel in druckProcess.Drueckbelege)
            {
                // Only entries for this print document whose user is the caller or the wildcard
                // "*"; sorting user names descending puts a name that starts with a letter or
                // digit before "*", so a personal setup wins over the wildcard.
                var benutzerCur = druckBel.Benutzern.Where(b => b.DruckbelegTAN == druckBel.TAN && (b.UserName == benutzer || b.UserName == "*"))
                                        .OrderByDescending(b => b.UserName).FirstOrDefault();
                if (benutzerCur == null)
                {
                    // Without a user entry, all three printers are the explicit printer or else
                    // the system default printer; paper bins and the background-picture flag keep
                    // their defaults.
                    benutzerCur = new DruckprozesseDruckbelegeBenutzer
                    {
                        ComputerName = "*",
                        Drucker1 = (String.IsNullOrWhiteSpace(printer) ? PrintersData.GetDefaultPrinter() : printer),
                        Drucker2 = (String.IsNullOrWhiteSpace(printer) ? PrintersData.GetDefaultPrinter() : printer),
                        Drucker3 = (String.IsNullOrWhiteSpace(printer) ? PrintersData.GetDefaultPrinter() : printer),
                        DruckbelegTAN = druckBel.TAN,
                        UserName = benutzer
                    };
                    TraceLog.LogVerbose("Kein Benutzer für Druckprozess '{0}' and Benutzer '{1}'. Generate Default", druckProcess.TAN, benutzer);
                }
                // Exemplare copies are printed one by one; with zero or fewer nothing is printed
                // for this document, but it is still marked as printed.
                for (int i = 1; i <= druckBel.Exemplare; i++)
                {
                    // Without a caller value, copy 1 is the original and later copies are marked;
                    // e.g. Exemplare 3 gives false, true, true.
                    var kopie = false;
                    // A caller-supplied "rpKopieText" wins for every copy.
                    if (kopieText == null)
                        kopie = i == 1 ? false : true;
                    else
                        kopie = kopieText.ToBoolean();

                    // A new config per copy with Quantity 1; a non-blank explicit printer replaces
                    // all three user printers, and only copy 1 carries the document's PDF file
                    // name, so the PDF is written once.
                    var config = new DruckConfig
                    {
                        Report = druckBel.BerichtName
                        ,
                        Quantity = 1
                        ,
                        Kopie = kopie
                        ,
                        Printer = (String.IsNullOrWhiteSpace(printer) ? benutzerCur.Drucker1 : printer)
                        ,
                        Printer2 = (String.IsNullOrWhiteSpace(printer) ? benutzerCur.Drucker2 : printer)
                        ,
                        Printer3 = (String.IsNullOrWhiteSpace(printer) ? benutzerCur.Drucker3 : printer)
                        ,
                        Papierschacht1 = benutzerCur.Papierschacht1
                        ,
                        Papierschacht2 = benutzerCur.Papierschacht2
                        ,
                        Papierschacht3 = benutzerCur.Papierschacht3
                        ,
                        Variante = druckProcess.Variante
                        ,
                        ExportPdfFileName = i == 1 ? druckBel.ExportPdfFileName : null
                    };


                    // This can only switch the preview off; without supressPreview the config
                    // keeps its default.
                    if (supressPreview)
                        config.Preview = false;

                    // These identify user, process and print document for the report and are added
                    // to the caller's list on every copy.
                    prms.Add(new NamedParameter { Name = "PrintUsername", DataType = DataTypeSimple.String, Value = benutzer });
                    prms.Add(new NamedParameter { Name = "Druckprozess", DataType = DataTypeSimple.Long, Value = ConversionHelper.ToString(druckProcess.TAN) });
                    prms.Add(new NamedParameter { Name = "Druckbeleg", DataType = DataTypeSimple.Long, Value = ConversionHelper.ToString(druckBel.TAN) });
                    // The user's background-picture setting goes to the viewer as text; the
                    // fallback user entry uses the field's default.
                    prms.Add(new NamedParameter { Name = "$UseBackgroundPictures", DataType = DataTypeSimple.Long, Value = ConversionHelper.ToString(benutzerCur.MitHintergrundbild) });

                    // The caption is rebuilt for each copy from this document's report name,
                    // before PrintReport reads the parameters.
                    RefreshAccessCaption(man, druckBel.BerichtName, prms);

                    // The print mark is saved once per document, before its first copy is printed.
                    if (i == 1)
                        AddDruckkennzeichen(man, belId, druckProcess, druckBel);
                    // Each copy's result is not checked, so PrintProzess does not learn whether a
                    // copy failed.
                    PrintReport(man, config, prms);
                }
                // After all copies, the document is marked printed for this process.
                DruckbelegKennzeichenData.SetKennzeichenGedruckt(man, belId, erfassungsart, druckProcess.TAN);
            }

            // Warehouse reports come after all print documents; a blank warehouse printer takes
            // the explicit printer, which may also be blank and then falls back to the default
            // printer in PrintLagerberichte.
            if (druckConfigLager != null)
            {
                if (String.IsNullOrWhiteSpace(druckConfigLager.Printer))
                    druckConfigLager.Printer = printer;
                PrintLagerberichte(man, belId, erfassungsart, druckConfigLager);
            }


            // True whenever a process was found, whatever the single print results were.
            return true;
        }

        /// <summary>
        /// Aktuelle Exportprozedur
        /// </summary>
        /// <param name="man">Mandanten Instanz</param>
        /// <param name="druckProcess">Aktueller Druckprozess</param>
        /// <param name="benutzer">Eingeloggter Benutzer</param>
        /// <param name="prms">Drucktabelle Parameter</param>
        public bool ExportProzess(Mandant man, DruckProcess druckProcess, string benutzer, string exportPath, string filename, string fileFormat, NamedParameters prms, DruckConfigLager druckConfigLager = null)
        {
            // Same guard and parameter reading as PrintProzess.
            if (druckProcess == null) return false;

            var belId = prms.TryGetItem("BelegHandle").Value.ToInt32();
            var erfassungsart = (Erfassungsart)(prms.Any(p => p.Name == "Erfassungsart") ? prms.TryGetItem("Erfassungsart").Value.ToInt16() : (short)0);
            foreach (var bel in druckProcess.Drueckbelege)
            {
                // The user entry is looked up only for logging; export uses no user printer or
                // paper bin.
                var benutzerCur = bel.Benutzern.Where(b => b.DruckbelegTAN == bel.TAN && (b.UserName == benutzer || b.UserName == "*"))
                                        .OrderByDescending(b => b.UserName).FirstOrDefault();
                if (benutzerCur == null)
                    TraceLog.LogVerbose("Kein Benutzer für Druckprozess '{0}' and Benutzer '{1}'.", druckProcess.TAN, benutzer);

                // Added to the caller's list once per print document, unlike the per-copy adds in
                // PrintProzess.
                prms.Add(new NamedParameter { Name = "PrintUsername", DataType = DataTypeSimple.String, Value = benutzer });
                prms.Add(new NamedParameter { Name = "Druckprozess", DataType = DataTypeSimple.Long, Value = ConversionHelper.ToString(druckProcess.TAN) });
                prms.Add(new NamedParameter { Name = "Druckbeleg", DataType = DataTypeSimple.Long, Value = ConversionHelper.ToString(bel.TAN) });

                // Has to run before the file name is built, because the name may take its text
                // from "$AccessCaption".
                RefreshAccessCaption(man, bel.BerichtName, prms);

                // Local copies, so every print document starts again from the caller's file name
                // and path.
                var fName = filename;
                var exPath = exportPath;
                // Ensures the folder ends with a backslash before the file name is added.
                if (exPath.Right(1) != @"\")
                    exPath += @"\";

                // Only a blank name or one holding the placeholder is rewritten, and only if a
                // caption exists; e.g. "Beleg_[$AccessCaption]" with caption "Rechnung 123" gives
                // "Beleg_Rechnung 123", and a blank name becomes the caption itself.
                if ((string.IsNullOrWhiteSpace(fName) || fName.Contains("[$AccessCaption]")) && prms.Any(p => p.Name == "$AccessCaption"))
                {
                    fName = (fName ?? string.Empty).Replace("[$AccessCaption]", prms.TryGetItem("$AccessCaption").Value);
                    if (string.IsNullOrWhiteSpace(fName))
                        fName = prms.TryGetItem("$AccessCaption").Value;
                }

                // fileFormat is the extension without a dot; e.g. folder "C:\Out\", name "Rechnung
                // 123" and "pdf" give "C:\Out\Rechnung 123.pdf".
                exPath = exPath + fName + "." + fileFormat;

                // All copies go in one job (Quantity = Exemplare) on a fixed PDF printer name with
                // the target path as second printer; Print writes the file through
                // ExportPdfFileName.
                var config = new DruckConfig
                {
                    Report = bel.BerichtName,
                    Quantity = bel.Exemplare,
                    Printer = "PDF-XChange",
                    Printer2 = exPath,
                    Variante = druckProcess.Variante,
                    Preview = false,
                    ExportPdfFileName = exPath
                };

                // The export result is not checked; ExportProzess returns true regardless.
                ExportReport(man, config, prms);
            }
            // Receives the unmodified exportPath; ExportLagerbericht adds the backslash itself,
            // and a null warehouse config returns at once.
            ExportLagerberichte(man, belId, erfassungsart, exportPath, fileFormat, druckConfigLager);
            return true;
        }

        /// <summary>
        /// Druck eines Reports mit ReportViewer
        /// </summary>
        /// <param name="man">Mandanten Instanz</param>
        /// <param name="report">ReportViewer Instanz</param>
        /// <param name="config">Konfiguration des Drucks</param>
        /// <param name="prms">Parameter welcher dem ReportViewer mitgeliefert werden muss</param>
        /// <param name="appId">ApplicationId, App.Designer, App.Formular, etc.</param>
        /// <returns></returns>
        static bool Print(Mandant man, ReportViewerViewModel report, DruckConfig config, NamedParameters prms, string appId = "Abf")
        {
            // The endpoint depends on whether the client uses integrated security.
            var endpoint = ServerConfigurationProxy.GetSDataHttpsEndpoint(man.Credential.UseIntegratedSecurity);
            // The endpoint address, "ol", "ControlCenterData" and the client's dataset name are
            // joined with "/" to form the data address for the viewer.
            var endpointComplete = String.Join("/", endpoint.Address, "ol", "ControlCenterData", man.DatasetName);

            // Adds a logging error handler on every call, in addition to any handler the caller
            // attached.
            report.OnError += (s, e) => TraceLog.LogError("Error by printing: {0}", e.Value);

            try
            {
                // A "Variante" parameter, if present, is overwritten with the resolved report
                // name.
                var prmVar = prms.FirstOrDefault(p => p.Name == "Variante");
                if (prmVar != null)
                    prmVar.Value = config.Report;

                // Without a language in the config, the "$Language" parameter fills it;
                // GetDefaultNamedParameters copied that parameter from config.Language.
                if (string.IsNullOrWhiteSpace(config.Language))
                {
                    var prmLang = prms.FirstOrDefault(b => b.Name == "$Language");
                    if (prmLang != null)
                        config.Language = prmLang.Value;
                }


                // The viewer runs on its own thread in a single-threaded apartment, which COM and
                // UI components need; the apartment state must be set before Start.
                var thread = new System.Threading.Thread(() => report.PrintReport(endpointComplete, man.Credential.Name, man.Credential.Password, appId, config.Report, prms, config.Language, asynchronus: config.PrintAsynch));
                thread.SetApartmentState(System.Threading.ApartmentState.STA);
                thread.Start();
                // Join blocks until the viewer call returns, so the export and result checks below
                // see the finished print.
                thread.Join();

                // The PDF is exported from the same viewer after the print call, only when a file
                // name was set.
                if (!string.IsNullOrWhiteSpace(config.ExportPdfFileName))
                    report.ExportPdf(config.ExportPdfFileName, false, false, false);

                // True when the viewer reports printed, or for asynchronous printing where the
                // outcome is unknown; otherwise false.
                if (report.Printed) return true;
                if (config.PrintAsynch) return true; // bei Mail-Druck kann man nicht sagen, ob ok gedruckt wurde.
            }
            catch
            {
                throw;
            }
            return false;

        }

        /// <summary>
        /// Changes the config in place: the report name is resolved through the app designer, and
        /// the variant is set to that name.
        /// </summary>
        private NamedParameters PrepareParameters(Mandant man, DruckConfig config, NamedParameters prms)
        {

            // Maps the given name to the designer's report name for the current library version,
            // within the client's open connection and transaction.
            config.Report = DruckAppDesignerData.GetAppDesignerReportName(man.GlobalDevice.RealConnection(), man.GlobalDevice.RealTransaction(), Renlarex.OfficeLine.Shared.CommonConstants.LibraryVersion, config.Report);
            config.Variante = config.Report;
            // The defaults are built from the already resolved config, so "Variante" carries the
            // resolved name.
            var prmsCopy = GetDefaultNamedParameters(config);
            // The caller's prms are updated in place with the defaults, and the returned list
            // holds only the defaults.
            prms.Upsert(prmsCopy);
            return prmsCopy;
        }

        /// <summary>
        /// Sets "$AccessCaption" from "ReportCaptionTitleMode": 0 or missing leaves it alone, 1
        /// takes the designer title of the report, 2 picks a fixed label or the original caption;
        /// the caption is then translated and the formatted document number is appended.
        /// </summary>
        public static void RefreshAccessCaption(Mandant man, string berichtName, NamedParameters prms) 
        {
            // A missing mode parameter counts as mode 0.
            int reportCaptionTitleMode = 0;
            if (prms.Any(p => p.Name == "ReportCaptionTitleMode"))
                reportCaptionTitleMode = prms.TryGetItem("ReportCaptionTitleMode").Value.ToInt16();

            // Modus 0: Belegbezeichnung nicht ändern
            if (reportCaptionTitleMode == 0)
                return;

            // The parameter is created before the modes are read, so modes other than 0 leave an
            // empty "$AccessCaption" even when no caption is found.
            if(!prms.Any(p => p.Name == "$AccessCaption"))
                prms.Add(new NamedParameter { Name = "$AccessCaption", DataType = DataTypeSimple.String });


            var accessCaption = "";
            if (reportCaptionTitleMode == 1) // Belegbezeichnung
            {
                // Mode 1 asks the app designer for the report title, for the same library version
                // as PrepareParameters.
                accessCaption = DruckAppDesignerData.GetAppDesignerReportTitle(man.GlobalDevice.RealConnection(), man.GlobalDevice.RealTransaction(), Renlarex.OfficeLine.Shared.CommonConstants.LibraryVersion, berichtName);
            }
            else if (reportCaptionTitleMode == 2)
            {
                // Mode 2 tests the report name in this order: "Lieferschein" first, then "Colli",
                // then the "$AccessCaptionOriginal" parameter; mode values above 2 find no
                // caption.
                if (berichtName.Contains("Lieferschein"))
                    accessCaption = "Lieferschein";
                else if (berichtName.Contains("Colli"))
                    accessCaption = "Packzettel";
                else if (prms.Any(p => p.Name == "$AccessCaptionOriginal"))
                    accessCaption = prms.TryGetItem("$AccessCaptionOriginal").Value;
            }

            // Without a caption, the existing "$AccessCaption" value is left as it is.
            if (String.IsNullOrWhiteSpace(accessCaption))
                return;

            // The language is "rpSprache" if set and not blank, else "$Language", else empty.
            var lang = prms.Any(p => p.Name == "rpSprache") ? prms.TryGetItem("rpSprache").Value : "";
            if (String.IsNullOrWhiteSpace(lang))
                lang = prms.Any(p => p.Name == "$Language") ? prms.TryGetItem("$Language").Value : "";
            // The caption is translated before the number is added, so the number itself is never
            // translated.
            accessCaption = man.TranslationService.GetTranslation(lang, accessCaption);

            // The formatted number is appended unless the caption already contains it; e.g.
            // "Rechnung" with "12345" and no separator gives "Rechnung 12345", while "Rechnung
            // 12345" stays unchanged.
            var belegnr = prms.Any(p => p.Name == "BelegnummerFormatiert") ? prms.TryGetItem("BelegnummerFormatiert").Value : "";
            // Unlike the other lookups, the separator name is matched case-insensitively; a
            // missing or whitespace-only separator becomes a single space.
            var separator = prms.Any(b => b.Name.ToLower() == "$Separator".ToLower()) ? ConversionHelper.ToString( prms.FirstOrDefault(b => b.Name.ToLower() == "$Separator".ToLower()).Value) : " ";
            if (String.IsNullOrWhiteSpace(separator)) separator = " ";
            if (!String.IsNullOrWhiteSpace(belegnr) && !accessCaption.Contains(belegnr))
                accessCaption = accessCaption + separator + belegnr;

            prms.SetParameter("$AccessCaption", ConversionHelper.ToString(accessCaption));
        }

        /// <summary>
        /// Records which report of which process was printed for the document, with the current
        /// time and the client's logged-in user, not the benutzer argument.
        /// </summary>
        private void AddDruckkennzeichen(Mandant mandant, int belId, DruckProcess druckprozess, DruckprozesseDruckbelege druckBel)
        {
            // Druckbeleg is always 0 here; the print document is identified through DruckbelegTAN.
            var kennzeichen = new DruckbelegKennzeichen
            {
                BelID = belId,
                Mandant = mandant.Id,
                Druckbeleg = 0,
                DruckbelegTAN = druckBel.TAN,
                Typ = druckprozess.Typ,
                BerichtName = druckBel.BerichtName,
                Datum = DateTime.Now,
                Mitarbeiter = mandant.Benutzer.Name,
                Warten = druckBel.Warten,
                Druckindex = druckBel.Druckindex,
                Druckkennzeichen = druckBel.Druckmodus,
                Exemplare = druckBel.Exemplare
            };
            DruckbelegKennzeichenData.Save(mandant, druckprozess.TAN, kennzeichen, true);
        }

        #endregion  Methods

        #region Print methods
        /// <summary>
        /// Löscht die Daten in der Temporären Print Datenquelle der entsprechenden Datenquelle
        /// </summary>
        /// <param name="mandant"></param>
        /// <param name="tableName"></param>
        public void ClearPrintTableData(Mandant mandant, string tableName, Renlarex.OfficeLine.Wawi.Tools.Erfassungsart erfassungsart)
        {
            // The table name gets the "t" prefix and the EK/VK suffix, and the connection id
            // limits the delete to this engine's rows.
            PrintEngineData.ClearPrintTableData(mandant, DataSourceNameEkVk(tableName, PrintEnum.DataSourceModus.TemporaereTabelle, erfassungsart), _connectionID, string.Empty);
        }
        /// <summary>
        /// Löscht die Daten in der Temporären Print Datenquelle der entsprechenden Datenquelle
        /// </summary>
        public void ClearPrintTableData(Mandant mandant, string tableName, string clause, Renlarex.OfficeLine.Wawi.Tools.Erfassungsart erfassungsart)
        {
            // Same as the other overload, but with a clause passed on to narrow which rows are
            // deleted.
            PrintEngineData.ClearPrintTableData(mandant, DataSourceNameEkVk(tableName, PrintEnum.DataSourceModus.TemporaereTabelle, erfassungsart), _connectionID, clause);
        }
        /// <summary>
        /// Erstellen der Druckdatenquellen-Tabellen in der Temporären Tabelle
        /// </summary>
        /// <param name="mandant"></param>
        public void UpdatePrintTableData(Mandant mandant, string tableName, Renlarex.OfficeLine.Wawi.Tools.Erfassungsart erfassungsart)
        {
            // Fills the temporary table for this connection and info-print id; the name follows
            // the same "t…EK/VK" rule.
            PrintEngineData.UpdatePrintTableData(mandant, DataSourceNameEkVk(tableName, PrintEnum.DataSourceModus.TemporaereTabelle, erfassungsart),_connectionID, _infodruckID);
        }

        /// <summary>
        /// Pre-increment, so after the constructor the calls return 1, 2, 3 and so on.
        /// </summary>
        public int NextDruckIndex()
        {
            _druckIndex++;
            return _druckIndex;
        }

        /// <summary>
        /// Name der Datenquelle mit Präfix (Modus) und Suffix EK/VK
        /// </summary>
        /// <param name="datasource"></param>
        /// <param name="dataSourceModus"></param>
        /// <param name="erfassungsart"></param>
        public string DataSourceNameEkVk(string datasource, PrintEnum.DataSourceModus dataSourceModus, Erfassungsart erfassungsart)
        {
            // The prefix is "t" for temporary tables and "dts" for any other mode; the suffix is
            // "EK" only for Einkauf, every other value gives "VK"; e.g. "Positionen" as a
            // temporary table for Einkauf gives "tPositionenEK".
            return String.Format("{0}{1}{2}",
                                        dataSourceModus == PrintEnum.DataSourceModus.TemporaereTabelle ? "t" : "dts",
                                        datasource, (int)erfassungsart == (int)Erfassungsart.Einkauf ? "EK" : "VK");
        }
        /// <summary>
        /// Records the "dts" name of a sub data source once; repeated calls with the same name and
        /// kind add nothing.
        /// </summary>
        public void AddUseDatasources(string dataSource, Erfassungsart erfassungsart)
        {
            var ds = DataSourceNameEkVk(dataSource, PrintEnum.DataSourceModus.PrintDataSource, erfassungsart);

            if (_usedSubDataSources.Contains(ds))
                return;

            _usedSubDataSources.Add(ds);
        }
        /// <summary>
        /// Einfügen des MaintDataSet Eintrags
        /// </summary>
        /// <param name="mandant"></param>
        public void AddMainDataSet(Mandant mandant)
        {
            // Writes the main data set entry from this instance's connection, table item index,
            // info-print id and date.
            PrintEngineData.AddMainDataSet(mandant,
                                                  _connectionID,
                                                  _currentTableItemIndex,
                                                  _infodruckID,
                                                  _infodruckDatum);
        }
        #endregion

        #region Lagerberichte
        /// <summary>
        /// Decides whether warehouse reports apply and returns the warehouse job id and the
        /// withdrawal direction through the ref arguments; on a false return these may already hold
        /// values.
        /// </summary>
        private bool ValidateLagerberichte(Mandant man, int belId, Erfassungsart erfassungsart, ref int lagerJobId, ref bool istEntnahme, DruckConfigLager druckConfigLager = null)
        {
            try
            {
                if (druckConfigLager == null)
                    return false;

                // At least one of the four report flags must be set.
                if (!druckConfigLager.Lagerauftrag && !druckConfigLager.LagerauftragKumuliert && !druckConfigLager.Warenbegleitschein && !druckConfigLager.WarenbegleitscheinKumuliert)
                    return false;


                // Sales and purchase documents are read from different entity sets, and the key
                // argument order differs between them; keep each as written.
                if (erfassungsart == Erfassungsart.Verkauf)
                {
                    var beleg = man.MainDevice.Entities.VKBelege.GetItem(belId, man.Id);
                    if (beleg == null)
                        return false;

                    var belegart = man.MainDevice.Entities.VKBelegarten.GetItem(beleg.BelegkennzeichenValue);
                    if (belegart == null)
                        return false;

                    // A stock booking effect of zero means the document type books no stock, so
                    // there is nothing to print.
                    if (belegart.LagerbuchungWirkung == 0)
                        return false;

                    lagerJobId = beleg.LagerJobIDValue;
                    // A negative effect marks a withdrawal, which later becomes "EntnahmeMode" -1.
                    istEntnahme = belegart.LagerbuchungWirkung < 0;
                }
                else if (erfassungsart == Erfassungsart.Einkauf)
                {
                    var beleg = man.MainDevice.Entities.EKBelege.GetItem(man.Id, belId);
                    if (beleg == null)
                        return false;

                    var belegart = man.MainDevice.Entities.EKBelegarten.GetItem(beleg.BelegkennzeichenValue);
                    if (belegart == null)
                        return false;

                    if (belegart.LagerbuchungWirkung == 0)
                        return false;

                    lagerJobId = beleg.LagerJobIDValue;
                    istEntnahme = belegart.LagerbuchungWirkung < 0;
                }
                else
                {
                    return false;
                }

                // A document without a warehouse job gets no warehouse reports.
                if (lagerJobId == 0)
                    return false;

                // Only jobs with at least one open booking are printed.
                if (!HatJobBuchungen(man, lagerJobId, erfassungsart))
                    return false;

                return true;
            }
            catch (Exception e)
            {
                // Errors are logged here and passed on to the caller unchanged.
                TraceLog.LogException(e);
                throw;
            }

        }
        /// <summary>
        /// Prints each enabled warehouse report with its own new parameter list, so none of the
        /// document's parameters are carried over.
        /// </summary>
        private void PrintLagerberichte(Mandant man, int belId, Erfassungsart erfassungsart, DruckConfigLager druckConfigLager = null)
        {
            if (druckConfigLager == null)
                return;

            try
            {
                var prms = new NamedParameters();
                var lagerJobId = 0;
                var istEntnahme = false;
                if (!ValidateLagerberichte(man, belId, erfassungsart, ref lagerJobId, ref istEntnahme, druckConfigLager))
                    return;

                // Fixed report name; PrepareParameters resolves it through the app designer like
                // any other report.
                var report = "rptAbfLagerAuftrag.Sage.Wawi";
                // One printer for all three trays: the warehouse printer if set, else the default
                // printer.
                var config = new DruckConfig
                {
                    Report = report,
                    Quantity = druckConfigLager.Quantity,
                    Kopie = false,
                    Printer = String.IsNullOrWhiteSpace(druckConfigLager.Printer) ? PrintersData.GetDefaultPrinter() : druckConfigLager.Printer,
                    Printer2 = String.IsNullOrWhiteSpace(druckConfigLager.Printer) ? PrintersData.GetDefaultPrinter() : druckConfigLager.Printer,
                    Printer3 = String.IsNullOrWhiteSpace(druckConfigLager.Printer) ? PrintersData.GetDefaultPrinter() : druckConfigLager.Printer,
                    Preview = druckConfigLager.Preview
                };
                // prms now refers to the defaults list returned by PrepareParameters, and the job
                // parameters are set on that list.
                prms = PrepareParameters(man, config, prms);

                // The job id and direction from ValidateLagerberichte; "EntnahmeMode" is -1 for
                // withdrawal, else 0.
                prms.SetParameter("Job", lagerJobId);
                prms.SetParameter("EntnahmeMode", istEntnahme ? -1 : 0);
                prms.SetParameter("NoSelection", 1);
                prms.SetParameter("SuppressNoDataMessage", 1);

                // Enabled reports print in this fixed order with the same config and parameters;
                // each call overwrites "BerichtMode" and "$AccessCaption" for the next one.
                if (druckConfigLager.Lagerauftrag)
                    PrintLagerbericht(man, config, prms, 41413, "Lagerbewegungsauftrag");
                if (druckConfigLager.LagerauftragKumuliert)
                    PrintLagerbericht(man, config, prms, 41416, "Lagerbewegungsauftrag, kumuliert");
                if (druckConfigLager.Warenbegleitschein)
                    PrintLagerbericht(man, config, prms, 41411, "Warenbegleitschein");
                if (druckConfigLager.WarenbegleitscheinKumuliert)
                    PrintLagerbericht(man, config, prms, 41415, "Warenbegleitschein, kumuliert");

            }
            catch (Exception e)
            {
                TraceLog.LogException(e);
                throw;
            }

        }
        /// <summary>
        /// Sets the report mode and a fixed caption label, then prints through the normal
        /// PrintReport path.
        /// </summary>
        private void PrintLagerbericht(Mandant man, DruckConfig config, NamedParameters prms, int berichtModus, string berichtBezeichnung)
        {
            try
            {
                prms.SetParameter("BerichtMode", berichtModus);
                prms.SetParameter("$AccessCaption", ConversionHelper.ToString(berichtBezeichnung));
                PrintReport(man, config, prms);
            }
            catch (Exception e)
            {
                TraceLog.LogException(e);
                throw;
            }
        }
        /// <summary>
        /// Like PrintLagerberichte, but each enabled report becomes its own file under exportPath.
        /// </summary>
        private void ExportLagerberichte(Mandant man, int belId, Erfassungsart erfassungsart, string exportPath, string fileFormat, DruckConfigLager druckConfigLager = null)
        {
            if (druckConfigLager == null)
                return;

            try
            {
                var prms = new NamedParameters();
                var lagerJobId = 0;
                var istEntnahme = false;
                if (!ValidateLagerberichte(man, belId, erfassungsart, ref lagerJobId, ref istEntnahme, druckConfigLager))
                    return;

                // The same empty parameter list is passed to each export; ExportLagerbericht sets
                // all report-specific values itself.
                if (druckConfigLager.Lagerauftrag)
                    ExportLagerbericht(man, prms, lagerJobId, istEntnahme, 41413, "Lagerbewegungsauftrag", exportPath, fileFormat);
                if (druckConfigLager.LagerauftragKumuliert)
                    ExportLagerbericht(man, prms, lagerJobId, istEntnahme, 41416, "Lagerbewegungsauftrag, kumuliert", exportPath, fileFormat);
                if (druckConfigLager.Warenbegleitschein)
                    ExportLagerbericht(man, prms, lagerJobId, istEntnahme, 41411, "Warenbegleitschein", exportPath, fileFormat);
                if (druckConfigLager.WarenbegleitscheinKumuliert)
                    ExportLagerbericht(man, prms, lagerJobId, istEntnahme, 41415, "Warenbegleitschein, kumuliert", exportPath, fileFormat);

            }
            catch (Exception e)
            {
                TraceLog.LogException(e);
                throw;
            }

        }
        private void ExportLagerbericht(Mandant man, NamedParameters prms, int lagerJobId, bool istEntnahme, int berichtModus, string berichtBezeichnung, string exportPath, string fileFormat)
        {
            try
            {
                var report = "rptAbfLagerAuftrag.Sage.Wawi";

                // The file name is the report label; with the four labels passed from
                // ExportLagerberichte the placeholder branch below is never taken, so e.g.
                // "Warenbegleitschein" gives "Warenbegleitschein.pdf" for "pdf".
                var fName = berichtBezeichnung;
                var exPath = exportPath;
                // Same backslash rule as ExportProzess.
                if (exPath.Right(1) != @"\")
                    exPath += @"\";

                if ((string.IsNullOrWhiteSpace(fName) || fName.Contains("[$AccessCaption]")) && prms.Any(p => p.Name == "$AccessCaption"))
                {
                    fName = fName.Replace("[$AccessCaption]", prms.TryGetItem("$AccessCaption").Value);
                    if (string.IsNullOrWhiteSpace(fName))
                        fName = prms.TryGetItem("$AccessCaption").Value;
                }

                // e.g. folder "C:\Out\" and label "Lagerbewegungsauftrag, kumuliert" with "pdf"
                // give "C:\Out\Lagerbewegungsauftrag, kumuliert.pdf".
                exPath = exPath + fName + "." + fileFormat;

                // One copy, no preview, a fixed PDF printer name and the target path, as in
                // ExportProzess.
                var config = new DruckConfig
                {
                    Report = report,
                    Quantity = 1,
                    Printer = "PDF-XChange",
                    Printer2 = exPath,
                    Preview = false,
                    ExportPdfFileName = exPath
                };
                // After this line prms refers to the defaults list, so the values below are set on
                // that list, not on the caller's list.
                prms = PrepareParameters(man, config, prms);

                prms.SetParameter("Job", lagerJobId);
                prms.SetParameter("EntnahmeMode", istEntnahme ? -1 : 0);
                prms.SetParameter("NoSelection", 1);
                prms.SetParameter("SuppressNoDataMessage", 1);
                prms.SetParameter("BerichtMode", berichtModus);
                // The caption is the report label, so the report heading matches the file name.
                prms.SetParameter("$AccessCaption", ConversionHelper.ToString(berichtBezeichnung));

                ExportReport(man, config, prms);

            }
            catch (Exception e)
            {
                TraceLog.LogException(e);
                throw;
            }
        }
        /// <summary>
        /// Counts the client's bookings for the job with Status 0 and Intern 0 and returns true for
        /// one or more.
        /// </summary>
        private bool HatJobBuchungen(Mandant man, int jobID, Erfassungsart erfassungsart)
        {
            try
            {
                var sql = "select count(BuchungsID) as AnzahlDatensaetze from ELBELORLagerplatzbuchungen where Mandant = @Mandant and Job = @Job and Status = 0  and Intern = 0";
                // The anonymous object fills @Mandant and @Job by name.
                var anz = man.MainDevice.ExecuteScalar<Int32>(sql, new {Mandant = man.Id, Job = jobID});
                if (anz > 0)
                    return true;
                return false;
            }
            catch (Exception e)
            {
                TraceLog.LogException(e);
                throw;
            }

        }
    #endregion
    }
}
