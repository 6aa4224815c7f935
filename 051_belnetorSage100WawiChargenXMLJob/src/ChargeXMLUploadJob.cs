/*
 * Uploads previously exported batch XML files to a remote portal. The constructor reads the export
 * and import folders from client-wide properties and fails if either is blank. Execute holds a
 * job-wide semaphore and fetches the exports recorded since the given date. For each export it
 * locks the batch key and resolves the file under the supplier's subfolder of the export folder.
 * If the entry is still pending and the file exists, it posts the file content. An exception
 * anywhere in Execute is added to Errors rather than thrown to the caller.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Net.Http;
using System.Threading.Tasks;
using NLog;
using Renlarex.Core.MultiUser;
using belnetor.OfficeLine.Wawi.RENROZO.Chargen.XML;
using belnetor.Sage100.Integration;
using belnetor.Sage100.Wawi.ChargenXML.Jobs.Properties;
using RestSharp;
using System.Collections.Generic;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;

namespace belnetor.Sage100.Wawi.ChargenXML.Jobs
{
    public class ChargeXMLUploadJob : PrepareExecuteProcessBase
    {
        #region Consts

        public const string SemphoreXmlUpload = "Chargen XML-ExportUpload";

        private const int XmlImportPathPropertyId = 250203838;
        private const int XmlExportPathPropertyId = 250203837;
        private const int ErrorMessageNumber = 25020;

        private readonly DateTime _exportDatumVon;
        private readonly string _xmlImportPath;
        private readonly string _xmlExportPath;

        private static readonly NLog.Logger logger = LogManager.GetCurrentClassLogger();

        private static readonly HttpClient MyHttpClient = new HttpClient();
        private static readonly RestClient MyRestClient = new RestClient("http://example.com");

        // The portal account comes from the environment (settings of the machine the job runs on).
        private static readonly string username = Environment.GetEnvironmentVariable("BELNETOR_CHARGENXML_UPLOAD_USER");
        private static readonly string password = Environment.GetEnvironmentVariable("BELNETOR_CHARGENXML_UPLOAD_PASSWORD");
        #endregion

        #region Constructors
        public ChargeXMLUploadJob(Mandant man, DateTime exportDatumVon) : base(man)
        {
            // A date rejected by the check stops construction before any client property is read.
            if (!exportDatumVon.IsValidDateTime())
                throw new ArgumentException("Datum erforderlich.", nameof(exportDatumVon));

            _exportDatumVon = exportDatumVon;
            _xmlImportPath = Mandant.PropertyManager.PropertiesAllUsers.GetString(XmlImportPathPropertyId);
            _xmlExportPath = Mandant.PropertyManager.PropertiesAllUsers.GetString(XmlExportPathPropertyId);
            // Both folders are checked at construction, so a client without these settings fails
            // before any lock is taken or any file is touched.
            if (string.IsNullOrWhiteSpace(_xmlExportPath)) throw new ApplicationException("XML Exportpfad ist leer.");
            if (string.IsNullOrWhiteSpace(_xmlImportPath)) throw new ApplicationException("XML Importpfad ist leer.");
        }
        #endregion

        #region Overrides

        public override void Execute()
        {
            try
            {
                using (var sem = Mandant.MultiUserServiceMain.AquireSemaphore(SemphoreXmlUpload, SemaphoreLockMode.Standard))
                {
                    // Unlike a failed per-key lock, a failed job lock ends the run: it is recorded
                    // under the error number and thrown, and the catch below records that
                    // exception as well.
                    if (sem.Failed)
                    {
                        Errors.AppendError(ErrorMessageNumber, sem.LockDescription);
                        throw new ApplicationException(sem.LockDescription);
                    }

                    var exportsToProcess = XMLContentExportData.GetExportsToUpload(Mandant, _exportDatumVon);

                    Message.DoMeterInit(Resources.InfoProcessingUploadChargen, exportsToProcess.Count);
                    foreach (var xmlContent in exportsToProcess)
                    {
                        var keyExport = new ChargenXmlKey()
                        {
                            Artikelnummer = xmlContent.Artikel, 
                            AuspraegungId = xmlContent.AuspraegungId, 
                            Charge = xmlContent.Charge,
                            Kto = xmlContent.SupplierCode
                        };

                        // The lock name comes from the key's CollectionKey, built from article,
                        // variant, batch and supplier; a key locked elsewhere is skipped without
                        // error.
                        using (var keySemaphore = Mandant.MultiUserServiceMain.AquireSemaphore(keyExport.CollectionKey, SemaphoreLockMode.Standard))
                        {
                            if (keySemaphore.Failed) continue;

                            // Path.Combine throws on a null segment, so entries without a supplier
                            // code or file name are skipped first; for example, export folder E,
                            // supplier "S1" and file "a.xml" resolve to E\S1\a.xml.
                            if (string.IsNullOrEmpty(xmlContent.SupplierCode) || string.IsNullOrEmpty(xmlContent.FileName)) continue;
                            var fullFileName = Path.Combine(_xmlExportPath, xmlContent.SupplierCode, xmlContent.FileName);
                            if (!ValidateUpload(xmlContent, fullFileName)) continue;

                            var result = ExportUpload(xmlContent, fullFileName);
                        }

                        Message.DoMeterUpdate();
                    }

                    Message.DoMeterRemove();
                }
            }
            catch (Exception e)
            {
                Errors.AppendException(e);
            }
        }

        public override void Prepare()
        {
            Debug.Assert(false, "TODO: Rest Client instanziieren");
        }
        #endregion

        #region Private

        /// <summary>
        /// An entry counts as pending only with a non-zero export id, no upload date beyond
        /// DateTime.MinValue, an empty upload status, both name parts set and the file present on
        /// disk.
        /// </summary>
        private bool ValidateUpload(XMLContentExport content, string fullFileName)
        {
            if (content.ExportId == 0) return false;
            if (content.UploadDate > DateTime.MinValue) return false;
            if (!string.IsNullOrEmpty(content.UploadStatus)) return false;

            if (string.IsNullOrEmpty(content.FileName)) return false;
            if (string.IsNullOrEmpty(content.SupplierCode)) return false;

            if (!File.Exists(fullFileName)) return false;

            return true;
        }

        /// <summary>
        /// The portal's response body is deserialized into this shape by RestSharp.
        /// </summary>
        public class StatusModel
        {
            public int StatusCode;
            public List<string> StatusMessages;
            public Dictionary<string, string> Lots { get; set; }
        }

        private async Task<bool> ExportUpload(XMLContentExport xmlContent, string fullFileName)
        {
            try
            {
                var xml = XMLHelper.GetStringFileContent(fullFileName);

                // A null response is read as an unreachable service, and a response without status
                // messages is read as an outdated service version.
                var respons = UploadXml(username, password, xml);
                var statusInfo = "";
                if (respons != null)
                {
                    if (respons.StatusMessages != null)
                    {
                        // Messages are joined with a newline after each; "OK" and "2 lots" give
                        // "OK\n2 lots\n".
                        foreach (var statusMessage in respons.StatusMessages)
                        {
                            statusInfo += statusMessage + "\n";
                        }

                    }
                    else
                    {
                        statusInfo =
                            "Der XML Upload Service der Zielplattform besitzt eine veraltete Version und kann mit dieser Anwendung nicht erreicht werden.";
                    }
                }
                else
                {
                    statusInfo = "Der Service konnte nicht erreicht werden.";
                }
            }
            catch (Exception e)
            {
                // A failure while reading the file or posting is recorded in Errors and not
                // rethrown, so the loop in Execute goes on with the next entry.
                Errors.AppendException(e);
                return false;
            }

            return false;
        }

        /// <summary>
        /// Posts the XML as the raw request body with content type text/xml. The language code and
        /// account are sent in the query string. Returns whatever RestSharp deserialized into Data.
        /// </summary>
        private static StatusModel UploadXml(string username, string password, string xml)
        {
            var lang = "de";

            var url =
                $"https://upload-portal.example/api/Upload/PostXML?languageCode={lang}&user={username}&password={password}";

            var client = new RestClient(url);
            var request = new RestRequest();
            request.Method = Method.POST;
            request.AddHeader("Accept", "text/xml");
            request.Parameters.Clear();

            request.AddParameter("text/xml", xml, ParameterType.RequestBody);

            var response = client.Execute<StatusModel>(request);

            return response.Data;
        }
        #endregion
    }
}
