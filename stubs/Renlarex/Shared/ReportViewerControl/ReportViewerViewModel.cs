// Stand-in for the Renlarex host: the report viewer (ReportViewerViewModel) of the application server's report
// engine. No report server exists here: a print writes what would be printed (report, application, printer,
// language, parameters) as a text file into the print folder (environment variable BELNETOR_PRINT_DIR, else
// "print" below the current folder); an export writes the same text to the file asked for.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using Renlarex.Shared.RealTimeData.Common;

namespace Renlarex.Shared.ReportViewerControl
{
    public class ReportViewerViewModel
    {
        private string _lastReport;
        private static int _jobNumber;

        public bool WaitForPrintCommand { get; set; }
        public bool Printed { get; private set; }
        /// <summary>The file the last print or export wrote.</summary>
        public string LastOutputFile { get; private set; }

        public event EventHandler<EventArgs<Exception>> OnError;
        public event EventHandler OnPrinting;
        public event EventHandler<SendEMailEventArgs> OnSendEmail;

        public static string PrintFolder
        {
            get
            {
                var dir = Environment.GetEnvironmentVariable("BELNETOR_PRINT_DIR");
                return string.IsNullOrWhiteSpace(dir) ? Path.Combine(Environment.CurrentDirectory, "print") : dir;
            }
        }

        /// <summary>Renders the report with the parameters and sends it to the printer named in $StandardPrinter.</summary>
        public void PrintReport(string endpoint, string userName, string password, string applicationId, string reportName,
                                NamedParameters parameters, string language, bool asynchronus = false)
        {
            try
            {
                _lastReport = Render(endpoint, userName, applicationId, reportName, parameters, language);
                var printer = parameters?.TryGetItem("$StandardPrinter")?.Value;
                // A printer that is an e-mail target asks the application to send the report.
                if (printer != null && printer.IndexOf("E-Mail", StringComparison.OrdinalIgnoreCase) >= 0)
                {
                    OnSendEmail?.Invoke(this, new SendEMailEventArgs(reportName));
                    return;
                }
                OnPrinting?.Invoke(this, EventArgs.Empty);
                Directory.CreateDirectory(PrintFolder);
                var number = System.Threading.Interlocked.Increment(ref _jobNumber);
                var file = Path.Combine(PrintFolder, string.Format("{0:yyyyMMdd-HHmmss}-{1}-{2}.txt", DateTime.Now, number, Safe(reportName)));
                File.WriteAllText(file, _lastReport, Encoding.UTF8);
                LastOutputFile = file;
                Printed = true;
            }
            catch (Exception ex)
            {
                Printed = false;
                OnError?.Invoke(this, new EventArgs<Exception>(ex));
            }
        }

        /// <summary>The same with the password as the host's credential holds it.</summary>
        public void PrintReport(string endpoint, string userName, System.Security.SecureString password, string applicationId, string reportName,
                                NamedParameters parameters, string language, bool asynchronus = false)
            => PrintReport(endpoint, userName, (string)null, applicationId, reportName, parameters, language, asynchronus);

        /// <summary>Writes the last rendered report to the file (the format follows the file's extension).</summary>
        public void Export(string fullFilename) => Write(fullFilename);

        public void ExportPdf(string fileName, bool openFile, bool showDialog, bool overwritePrompt) => Write(fileName);

        private void Write(string fileName)
        {
            if (_lastReport == null) throw new InvalidOperationException("Kein Bericht geladen.");
            var path = fileName.Replace('\\', Path.DirectorySeparatorChar);
            var dir = Path.GetDirectoryName(path);
            if (!string.IsNullOrEmpty(dir)) Directory.CreateDirectory(dir);
            File.WriteAllText(path, _lastReport, Encoding.UTF8);
            LastOutputFile = path;
        }

        private static string Render(string endpoint, string userName, string applicationId, string reportName, NamedParameters parameters, string language)
        {
            var sb = new StringBuilder();
            sb.AppendLine("Report: " + reportName);
            sb.AppendLine("Application: " + applicationId);
            sb.AppendLine("Endpoint: " + endpoint);
            sb.AppendLine("User: " + userName);
            sb.AppendLine("Language: " + language);
            sb.AppendLine("Printer: " + parameters?.TryGetItem("$StandardPrinter")?.Value);
            sb.AppendLine("Copies: " + parameters?.TryGetItem("$Copies")?.Value);
            sb.AppendLine("Parameters:");
            foreach (var p in parameters ?? new NamedParameters())
                sb.AppendLine("  " + p.Name + " = " + p.Value);
            return sb.ToString();
        }

        private static string Safe(string name) => new string((name ?? "report").Select(c => Path.GetInvalidFileNameChars().Contains(c) ? '_' : c).ToArray());
    }
}
