/*
 * Drives report output through a report viewer view model against the server's SData HTTPS
 * endpoint for one client's dataset. Each Print or Export call first rebuilds the named-parameter
 * list with printer, paper-bin and copy defaults, then appends the document-specific report
 * parameters. It passes both, with the client's credentials and the language, to PrintReport,
 * optionally asynchronously. Export differs by forcing a fixed printer name into $StandardPrinter.
 * With the export constructor, the view model's send-email event instead writes the report to a
 * file built from the stored path, file name and format. Calls on one instance share and overwrite
 * fields such as the parameter list, printer and file name.
 */
using System;
using System.Diagnostics.CodeAnalysis;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Security;
using Renlarex.Core.Data;
using Renlarex.Core.Logging;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Data.Devices.Main;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared.ServerConfiguration;
using Renlarex.Shared.ApplicationServer;
using Renlarex.Shared.RealTimeData.Common;
using Renlarex.Shared.ReportViewerControl;
using Renlarex.Shared.ServiceModel;
using DataTypeSimple = Renlarex.Shared.RealTimeData.Common.Enumerations.DataTypeSimple;

namespace belnetor.OfficeLine.Integration.Print
{
    /// <summary>
    /// One instance serves one client. Endpoint and credentials are captured at construction, and
    /// the parameter list is replaced on every call.
    /// </summary>
    public class PrintEngine
    {
        #region Private Fields

        /// <summary>
        /// The export constructor subscribes vmOnSendEmail to this view model's send-email event,
        /// and Export attaches the error handler.
        /// </summary>
        private ReportViewerViewModel _viewModel;
        private IEndpoint _endpoint;
        /// <summary>
        /// Rebuilt by getDefaultNamedParameter on every Print or Export call, then extended by
        /// getReportNamedParameter; it stays null until the first call.
        /// </summary>
        private NamedParameters _namedParameters;
        private bool _istExport = false;
        private Mandant _mandant;
        /// <summary>
        /// Full report service address: the endpoint address followed by ol, ControlCenterData and
        /// the client's dataset name.
        /// </summary>
        private string _endpointComplete;
    
        private string _userName;
        private SecureString _securePassword;
        private int _belegHandle;
        private string _fileName;
        private string _exportPath;
        private string _exportFormat;
        /// <summary>
        /// Read by getDefaultNamedParameter for $StandardPrinter. Only the printer-taking Print
        /// overload sets it, so it keeps its last value between calls.
        /// </summary>
        private string _printer;

        #endregion

        #region Public Constructors

        /// <summary>
        /// Builds an instance for printing only; no send-email handler is attached and the export
        /// fields stay null.
        /// </summary>
        public PrintEngine (Mandant mandant)
        {
            _viewModel = new ReportViewerViewModel ();
            _mandant = mandant;
            SecureCredential credential = _mandant.Credential;
            _userName = credential.Name;
            _securePassword = credential.Password;

            // The credential's integrated-security flag selects which HTTPS endpoint is returned.
            _endpoint = ServerConfigurationProxy.GetSDataHttpsEndpoint (_mandant.Credential.UseIntegratedSecurity);
            // Example: address A and dataset D give A/ol/ControlCenterData/D.
            _endpointComplete = string.Join ("/", new [] {_endpoint.Address, "ol", "ControlCenterData", _mandant.DatasetName});
        }

        #endregion

        /// <summary>
        /// Builds an instance whose view model send-email event triggers a file export to
        /// exportPath with the given file name and format.
        /// </summary>
        public PrintEngine(Mandant mandant, string exportPath, string exportFormat, string filename) 
        {
            _viewModel = new ReportViewerViewModel();
            _viewModel.OnSendEmail += vmOnSendEmail;
            _mandant = mandant;
            SecureCredential credential = _mandant.Credential;
            _userName = credential.Name;
            _securePassword = credential.Password;

            _endpoint = ServerConfigurationProxy.GetSDataHttpsEndpoint(_mandant.Credential.UseIntegratedSecurity);
            _endpointComplete = string.Join("/", new[] { _endpoint.Address, "ol", "ControlCenterData", _mandant.DatasetName });
            _exportPath = exportPath;
            _exportFormat = exportFormat;
            _fileName = filename;
        }

        #region Public Methods
        /// <summary>
        /// Gets mit dem Parameter
        /// </summary>
        /// <param name="reportPart">Parameter für eine partielle Reportausgabe (jobAccess%, jobControlCenter/Designer%, dsn=…;db=…;pw=…;uid=…%, …)</param>
        /// <param name="belegHandle">Der Belegparameter des Ausgabereports, welcher als reportParameter[0] an den Report übergeben wird.</param>
        /// <param name="sprache">Die Sprache welche für die Reportausgabe verwendet wird.</param>
        /// <param name="reportBezeichnung">Der Reporttitel welcher dem Report als reportTitle im ReportParameter übergeben wird.</param>
        /// <param name="erfassungsart">Der Reportparameter, welcher in der mehrzahl der Reports als Erfassungsart verwendet wird.</param>
        /// <param name="variante">Der Parameter welcher für die Reportvariante verwendet wird.</param>
        /// <param name="istKopie">Ist der Ausdruck eine Kopie.</param>
        /// <param name="istInfodruck">Ist der Ausdruck ein Infodruck.</param>
        /// <param name="istArchivdruck">Ist der Ausdruck ein Archivdruck.</param>
        /// <param name="aenderungsNr">Die Änderungsnummer</param>
        /// <param name="istSchlussrechnungInErfassung">Ist die Schlussrechnung im der Erfassung.</param>
        /// <param name="VESRMode">Den Parameter für
        ///         0 = kein Bvr
        ///         1 = r
        ///         2 = b        
        /// </param>
        /// <param name="fileName">Das Export zu welchem gedruckt werden soll.</param>
        /// <param name="istAsync">Druck soll im asynchronem Modus gestartet werden, die Methode kehrt sofort zurück.</param>
        public void Export(string reportPart, int belegHandle, string sprache, string reportBezeichnung,
            short erfassungsart, string variante, bool istKopie, bool istInfodruck, bool istArchivdruck,
            int aenderungsNr, bool istSchlussrechnungInErfassung, string VESRMode, string fileName, bool istAsync)
        {
            try
            {
                var secPassword = new SecureString();
                "".ToList().ForEach(c => secPassword.AppendChar(c));

              

                var username =_mandant.Credential.Name;
                secPassword = _mandant.Credential.Password;

                // The defaults must be built first because that call replaces _namedParameters;
                // the report parameters are then appended to the fresh list.
                getDefaultNamedParameter();
                getReportNamedParameter(belegHandle, sprache, reportBezeichnung, erfassungsart, variante, istKopie, istInfodruck, istArchivdruck, aenderungsNr, istSchlussrechnungInErfassung);
                _istExport = true;
                _belegHandle = belegHandle;
                // Overwrites the file name given to the constructor; vmOnSendEmail uses this value
                // when the export file is written.
                _fileName = fileName;
                // The lookup finds the $StandardPrinter entry just added by
                // getDefaultNamedParameter, which holds _printer. The null branch adds one if the
                // list lacks it.
                var stdPrinter = _namedParameters.FromName("$StandardPrinter");
                if (stdPrinter == null)
                {
                    stdPrinter = new NamedParameter()
                    {
                        Name = "$StandardPrinter",
                        DataType = DataTypeSimple.LocaleNeutralString,
                    };
                    _namedParameters.Add(stdPrinter);
                }

                // Export always targets this fixed printer name, whatever printer was stored
                // before.
                stdPrinter.Value = "PDF-XChange";
                // Removing before adding keeps the handler attached exactly once, even when Export
                // runs several times on the same instance.
                _viewModel.OnError -= _viewModel_OnError;
                _viewModel.OnError+= _viewModel_OnError;
                _viewModel.PrintReport(_endpointComplete, username, secPassword, "Abf", reportPart, _namedParameters, sprache, istAsync);
            }
            catch (Exception ex)
            {
                // Only the message is logged; the exception is rethrown with its original stack
                // intact.
                Tools.TraceLog().LogError(ex.Message);
                throw;
            }
        }

        private void _viewModel_OnError(object sender, EventArgs<Exception> e)
        {
        }

        /// <summary>
        /// Gets mit dem Parameter
        /// </summary>
        /// <param name="reportPart">Parameter für eine partielle Reportausgabe (jobAccess%, jobControlCenter/Designer%, dsn=…;db=…;pw=…;uid=…%, …)</param>
        /// <param name="belegHandle">Der Belegparameter des Ausgabereports, welcher als reportParameter[0] an den Report übergeben wird.</param>
        /// <param name="sprache">Die Sprache welche für die Reportausgabe verwendet wird.</param>
        /// <param name="reportBezeichnung">Der Reporttitel welcher dem Report als reportTitle im ReportParameter übergeben wird.</param>
        /// <param name="erfassungsart">Der Reportparameter, welcher in der mehrzahl der Reports als Erfassungsart verwendet wird.</param>
        /// <param name="variante">Der Parameter welcher für die Reportvariante verwendet wird.</param>
        /// <param name="istKopie">Ist der Ausdruck eine Kopie.</param>
        /// <param name="istInfodruck">Ist der Ausdruck ein Infodruck.</param>
        /// <param name="istArchivdruck">Ist der Ausdruck ein Archivdruck.</param>
        /// <param name="aenderungsNr">Die Änderungsnummer</param>
        /// <param name="istSchlussrechnungInErfassung">Ist die Schlussrechnung im der Erfassung.</param>
        /// <param name="VESRMode">Den Parameter für
        ///         0 = kein Bvr
        ///         1 = r
        ///         2 = b        
        ///         </param>
        /// <param name="reportCaption">Gibt den in der Metadatenbeschreibung hinterlegten Titel vor. Da auch die Datenbankanmeldung zweckentfremdet ist, ist der Titel eigentlich auch nicht so wichtig.</param>
        public void Print(string reportPart, int belegHandle, string sprache, string reportBezeichnung,
                          short erfassungsart, string variante, bool istKopie, bool istInfodruck, bool istArchivdruck,
                          int aenderungsNr, bool istSchlussrechnungInErfassung, string VESRMode, string reportCaption, bool istAsync)
        {
            // Delegates with an empty printer, so $StandardPrinter is sent as an empty string.
            this.Print(string.Empty, reportPart, belegHandle, sprache, reportBezeichnung, erfassungsart, variante,
                       istKopie,
                       istInfodruck, istArchivdruck, aenderungsNr, istSchlussrechnungInErfassung, VESRMode,
                       reportCaption, istAsync);
        }

        /// <summary>
        /// Prints with an explicit printer, which reaches the report as $StandardPrinter.
        /// </summary>
        public void Print(string printer, string reportPart, int belegHandle, string sprache, string reportBezeichnung,
                          short erfassungsart, string variante, bool istKopie, bool istInfodruck, bool istArchivdruck,
                          int aenderungsNr, bool istSchlussrechnungInErfassung, string VESRMode, string reportCaption, bool istAsync)
        {
            try
            {

               
                var secPassword = new SecureString();
                "".ToList().ForEach(c => secPassword.AppendChar(c));

                var username = _mandant.Credential.Name; 
                secPassword = _mandant.Credential.Password;
                _belegHandle = belegHandle;
                // Must be set before getDefaultNamedParameter, which copies _printer into
                // $StandardPrinter at that moment.
                _printer = printer;
                getDefaultNamedParameter();
                getReportNamedParameter(belegHandle, sprache, reportBezeichnung, erfassungsart, variante, istKopie,
                    istInfodruck, istArchivdruck, aenderungsNr, istSchlussrechnungInErfassung);

                // Unlike Export, this path attaches no error handler to the view model.
                _viewModel.PrintReport(_endpointComplete, username,
                    secPassword,
                    "Abf", reportPart, _namedParameters, sprache, istAsync);

            }
            catch (Exception ex)
            {
                Tools.TraceLog().LogError(ex.Message);
                throw;
            }
        }

        /// <summary>
        /// Appends the per-document parameters to the list just built by getDefaultNamedParameter;
        /// calling it twice without a rebuild would add each name again. Boolean flags are encoded
        /// as -1 for true and 0 for false.
        /// </summary>
        private void getReportNamedParameter(int belegHandle, string sprache, string reportBezeichnung, short erfassungsart, 
             string variante, bool istKopie, bool istInfodruck, bool istArchivdruck, int aenderungsNr, bool istSchlussrechnungInErfassung)
        {
            // The document handle travels as its decimal text, for example 1234 becomes "1234".
            _namedParameters.Add(new NamedParameter()
            {
                Name = "BelegHandle",
                DataType = DataTypeSimple.Integer,
                Value = belegHandle.ToString(),
            });

            _namedParameters.Add(new NamedParameter()
            {
                Name = "Erfassungsart",
                DataType = DataTypeSimple.Integer,
                Value = ConversionHelper.ToString(erfassungsart, true),
            });

            _namedParameters.Add(new NamedParameter()
            {
                Name = "Variante",
                DataType = DataTypeSimple.LocaleNeutralString,
                Value = variante,
            });

            _namedParameters.Add(new NamedParameter()
            {
                Name = "$AccessCaption",
                DataType = DataTypeSimple.LocaleNeutralString,
                Value = reportBezeichnung
            });

            // The language is sent twice, here as $Language and again as rpSprache at the end.
            _namedParameters.Add(new NamedParameter()
            {
                Name = "$Language",
                DataType = DataTypeSimple.LocaleNeutralString,
                Value = sprache
            });

            _namedParameters.Add(new NamedParameter()
            {
                Name = "rpKopieText",
                DataType = DataTypeSimple.Integer,
                Value = istKopie ? "-1" : "0"
            });

            _namedParameters.Add(new NamedParameter()
            {
                Name = "Infodruck",
                DataType = DataTypeSimple.Integer,
                Value = istInfodruck ? "-1".ToString(CultureInfo.InvariantCulture) : "0"
            });

            _namedParameters.Add(new NamedParameter()
            {
                Name = "Archivdruck",
                DataType = DataTypeSimple.Integer,
                Value = istArchivdruck ? "-1" : "0"
            });

            _namedParameters.Add(new NamedParameter()
            {
                Name = "AenderungsNr",
                DataType = DataTypeSimple.Integer,
                Value = ConversionHelper.ToString(aenderungsNr),
            });

            // From here on most values are fixed and do not depend on the arguments. They are
            // NoSelection -1, rpConnId 0 and rpCountry 1, and after the final-invoice flag come
            // Stapeldruck 1, IsEmail 0 and rpSC -1.
            _namedParameters.Add(new NamedParameter()
            {
                Name = "NoSelection",
                DataType = DataTypeSimple.Integer,
                Value = "-1"
            });
            
            _namedParameters.Add(new NamedParameter()
            {
                Name = "rpConnId",
                DataType = DataTypeSimple.Integer,
                Value = "0"
            });
            _namedParameters.Add(new NamedParameter()
            {
                Name = "rpCountry",
                DataType = DataTypeSimple.Integer,
                Value = "1".ToString()
            });

            _namedParameters.Add(new NamedParameter()
            {
                Name = "VKIstSchlussrechnungInErfassung",
                DataType = DataTypeSimple.Integer,
                Value = istSchlussrechnungInErfassung ? "-1" : "0"
            });

            _namedParameters.Add(new NamedParameter()
            {
                Name = "Stapeldruck",
                DataType = DataTypeSimple.Integer,
                Value = "1"
            });

            _namedParameters.Add(new NamedParameter()
            {
                Name = "IsEmail",
                DataType = DataTypeSimple.Integer,
                Value = "0"
            });

            _namedParameters.Add(new NamedParameter()
            {
                Name = "rpSC",
                DataType = DataTypeSimple.Integer,
                Value = "-1"
            });

            _namedParameters.Add(new NamedParameter()
            {
                Name = "rpSprache",
                DataType = DataTypeSimple.LocaleNeutralString,
                Value = sprache
            });

        }

        /// <summary>
        /// These suppressions apply to getDefaultNamedParameter, the next member; the region end
        /// between them does not detach them.
        /// </summary>
        [SuppressMessage("StyleCop.CSharp.OrderingRules",
                            "SA1201:ElementsMustAppearInTheCorrectOrder",
                            Justification = "Reviewed. Suppression is OK here.")]
        [SuppressMessage("StyleCop.CSharp.OrderingRules",
                           "SA1202:ElementsMustBeOrderedByAccess",
                           Justification = "Reviewed. Suppression is OK here.")]
      
       

        #endregion
        private void getDefaultNamedParameter()
        {
            // A new collection replaces the previous one, so parameters from an earlier call do
            // not carry over.
            var namedParameters = new NamedParameters();
            namedParameters.Add(new NamedParameter()
            {
                Name = "$SuppressDefaultPrint",
                DataType = DataTypeSimple.Boolean,
                Value = "0"
            });

            // Takes _printer as it is at this moment: empty from the delegating Print overload, or
            // null if nothing has set it yet.
            namedParameters.Add(new NamedParameter()
            {
                Name = "$StandardPrinter",
                DataType = DataTypeSimple.LocaleNeutralString,
                Value = this._printer
            });

            // The paper-bin printers and bins are all sent as empty strings, including the
            // integer-typed bins.
            namedParameters.Add(new NamedParameter()
            {
                Name = "$PaperBin2Printer",
                DataType = DataTypeSimple.LocaleNeutralString,
                Value =string.Empty
            });

            namedParameters.Add(new NamedParameter()
            {
                Name = "$PaperBin3Printer",
                DataType = DataTypeSimple.LocaleNeutralString,
                Value = string.Empty
            });

            namedParameters.Add(new NamedParameter()
            {
                Name = "$PaperBin1",
                DataType = DataTypeSimple.Integer,
                Value = string.Empty
            });

            namedParameters.Add(new NamedParameter()
            {
                Name = "$PaperBin2",
                DataType = DataTypeSimple.Integer,
                Value = string.Empty
            });

            namedParameters.Add(new NamedParameter()
            {
                Name = "$PaperBin3",
                DataType = DataTypeSimple.Integer,
                Value = string.Empty
            });

            // One copy unless the report changes it.
            namedParameters.Add(new NamedParameter()
            {
                Name = "$Copies",
                DataType = DataTypeSimple.Integer,
                Value = "1"
            });
            _namedParameters = namedParameters;
        }

        /// <summary>
        /// Runs when the view model raises its send-email event and exports to
        /// exportPath\fileName.format instead. For example, exportPath C:\out, file name R1 and
        /// format pdf give C:\out\R1.pdf. A relative exportPath is resolved against the current
        /// directory by Path.GetFullPath.
        /// </summary>
        private void vmOnSendEmail(object sender, SendEMailEventArgs e)
        {
            // The same path expression is logged before the export, so the trace shows the target
            // file.
            Tools.TraceLog().Verbose($"Exportiere Datei nach: {Path.GetFullPath (_exportPath) + "\\" + _fileName + "." + _exportFormat}");
            _viewModel.Export(Path.GetFullPath(_exportPath) + "\\" + _fileName + "." + _exportFormat);
        }

    }
}
