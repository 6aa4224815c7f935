/*
 * These tests run the extended-print queue end to end on a fresh database each.
 * ErwDruckHelper.AddErwDruck adds a document to abaErwDrucksteuerungBelege under the rule that
 * matches its type. ErwDruckBelegeManager, in print, export or e-mail mode, then works through the
 * queue and writes each outcome back onto the row. A status column is null while its step is
 * pending, -1 once it is done and 2 after an error, with the reason in FehlerText. Run calls the
 * host program's command line for the macro test and returns what it printed.
 */
using System;
using System.IO;
using System.Linq;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Wawi.ErwDruck;
using belnetor.Sage100.Wawi.ErwDruck.Helper;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.OfficeLine.Wawi.Tools;
using Xunit;

namespace ErwDruck.Tests
{
    /// <summary>The extended-print jobs on the seeded order confirmation BelID 1 (VVB 5001 for D100, rule 1, print process 6).</summary>
    public class ErwDruckJobTests
    {
        /// <summary>
        /// Reads the queue row of document 1 in company 1, or null if nothing was queued; the
        /// columns come back dynamic, so the assertions cast integers to long.
        /// </summary>
        private static dynamic Queue(Mandant man) =>
            man.MainDevice.QueryFirstOrDefault<dynamic>("SELECT * FROM abaErwDrucksteuerungBelege WHERE Mandant = 1 AND BelID = 1");

        /// <summary>
        /// Opens a copy of the template (or the given file) and queues document 1 of sales entry
        /// with print process 6, report rptVKAuftragsbestaetigung and user sa.
        /// </summary>
        private static Mandant Queued(string file = null)
        {
            var man = ErwDruckDatabase.Open(file);
            ErwDruckHelper.AddErwDruck(man, Erfassungsart.Verkauf, 1, 6, "rptVKAuftragsbestaetigung", "sa");
            return man;
        }

        // EDR-04
        [Fact]
        public void AddErwDruck_QueuesTheDocumentUnderItsRule()
        {
            var man = Queued();
            var row = Queue(man);
            Assert.NotNull(row);
            Assert.Equal(1L, (long)row.GrundlagenId);
            Assert.Equal(4000L, (long)row.Erfassungsart);
            Assert.Null(row.IstGedruckt);   // printer, export and e-mail are all still to do
            Assert.Null(row.IstExportiert);
            Assert.Null(row.IstEmailVersendet);
        }

        // EDR-01
        [Fact]
        public void PrintQueue_PrintsThroughTheProcessAndMarksTheRow()
        {
            // The Guid makes the folder unique to this run, so Directory.GetFiles sees only this
            // test's prints.
            var printDir = Path.Combine(Path.GetTempPath(), "edr-print-" + Guid.NewGuid().ToString("N"));
            // Print output goes to files in this folder; the variable is process-wide, so the
            // finally block clears it before later tests run.
            Environment.SetEnvironmentVariable("BELNETOR_PRINT_DIR", printDir);
            try
            {
                var man = Queued();
                // Pins the rule's copy count to 1, which the two-file assertion below relies on.
                man.MainDevice.Execute("UPDATE abaErwDrucksteuerung SET AnzahlKopien = 1 WHERE Mandant = 1 AND ID = 1");
                var manager = new ErwDruckBelegeManager(man, ExecuteMode.Print);
                manager.Execute();

                var row = Queue(man);
                Assert.Equal(-1L, (long)row.IstGedruckt);
                Assert.True(string.IsNullOrEmpty((string)row.FehlerText));
                var prints = Directory.GetFiles(printDir).Select(File.ReadAllText).ToList();
                Assert.Equal(2, prints.Count);   // the original and one copy, marked as such
                Assert.Single(prints, p => p.Contains("rpKopieText = 0"));
                var text = Assert.Single(prints, p => p.Contains("rpKopieText = -1"));
                Assert.Contains("Report: rptVKAuftragsbestaetigung.Sage.Wawi", text);
                Assert.Contains("Printer: Buero", text);
                // the queue's document, print process and user reach the report with the process's defaults
                Assert.Contains("BelegHandle = 1", text);
                Assert.Contains("Druckprozess = 6", text);
                Assert.Contains("PrintUsername = sa", text);
            }
            finally { Environment.SetEnvironmentVariable("BELNETOR_PRINT_DIR", null); }
        }

        // EDR-02
        [Fact]
        public void ExportQueue_WritesTheFileNamedByTheRule()
        {
            var exportDir = Path.Combine(Path.GetTempPath(), "edr-export-" + Guid.NewGuid().ToString("N"));
            var man = ErwDruckDatabase.Open();
            // The export path must be on the rule before the run; it is passed as a query
            // parameter rather than spliced into the SQL.
            man.MainDevice.Execute("UPDATE abaErwDrucksteuerung SET ExportPfad = @p WHERE Mandant = 1 AND ID = 1", new { p = exportDir });
            ErwDruckHelper.AddErwDruck(man, Erfassungsart.Verkauf, 1, 6, "rptVKAuftragsbestaetigung", "sa");

            new ErwDruckBelegeManager(man, ExecuteMode.Export).Execute();

            Assert.Equal(-1L, (long)Queue(man).IstExportiert);
            // The file name comes from the rule applied to the document; its content is what the
            // report wrote, checked here for the document handle.
            Assert.Contains("BelegHandle = 1", File.ReadAllText(Path.Combine(exportDir, "AB_5001.pdf")));
        }

        // EDR-03
        [Fact]
        public void EmailQueue_SendsTheMailToTheCustomerAddress()
        {
            var dir = Path.Combine(Path.GetTempPath(), "edr-mail-" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(dir);
            // Opens the folder to every account, because the sink may write into it under a
            // different user.
            System.Diagnostics.Process.Start("chmod", "777 " + dir).WaitForExit();
            // When running as root, the sink gets -u nobody, the account it switches to after
            // opening its socket.
            var user = Environment.UserName == "root" ? "-u nobody " : "";
            // smtp-sink on the rule's server 127.0.0.1:2525, announcing no AUTH, writing each mail into the folder
            using (var sink = System.Diagnostics.Process.Start(new System.Diagnostics.ProcessStartInfo("/usr/sbin/smtp-sink", $"-a {user}-d {dir}/%H%M%S. 127.0.0.1:2525 10") { UseShellExecute = false }))
            {
                try
                {
                    // Waits until the sink accepts connections, at most 50 tries 100 ms apart;
                    // break ends the loop on the first connect, and a sink that never starts lets
                    // the test fail later at the mail assertions.
                    for (int i = 0; i < 50; i++)
                    {
                        try { using (new System.Net.Sockets.TcpClient("127.0.0.1", 2525)) break; }
                        catch (System.Net.Sockets.SocketException) { System.Threading.Thread.Sleep(100); }
                    }
                    var man = Queued();
                    new ErwDruckBelegeManager(man, ExecuteMode.Email).Execute();

                    var mail = man.MainDevice.QueryFirstOrDefault<dynamic>("SELECT * FROM abaMailVersand");
                    Assert.Equal("einkauf@berger.test", (string)mail.MailTo);
                    Assert.Equal("belege@firma.test", (string)mail.MailFrom);
                    Assert.Equal("Ihre Auftragsbestätigung 2026-5001", (string)mail.MailSubject);
                    Assert.StartsWith("anbei Ihre Auftragsbestätigung 2026-5001.", (string)mail.MailBody);
                    Assert.Equal(-1L, (long)mail.IstGesendet);
                    Assert.Equal(-1L, (long)Queue(man).IstEmailVersendet);
                    var sent = File.ReadAllText(Directory.GetFiles(dir).Single());
                    Assert.Contains("To: einkauf@berger.test", sent);
                    Assert.Contains("filename=AB_5001.pdf", sent);
                    // Captures the attachment's base64 body after its filename header and blank
                    // line; the character class stops at the dashes of the next MIME boundary, and
                    // Convert.FromBase64String skips the embedded line breaks.
                    var pdf = System.Text.RegularExpressions.Regex.Match(sent, @"filename=AB_5001\.pdf\r?\n\r?\n([\w+/=\r\n]+)").Groups[1].Value;
                    Assert.Contains("BelegHandle = 1", System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(pdf)));
                }
                finally { sink.Kill(); }
            }
        }

        // EDR-03: a document larger than the rule's mail size limit sends no mail; the row ends as an error, not as sent.
        [Fact]
        public void EmailQueue_DocumentOverTheSizeLimit_IsAnError()
        {
            var man = Queued();
            // Any attachment exceeds a limit this small, and no SMTP sink runs in this test, so
            // the outcome rests on the size check alone.
            man.MainDevice.Execute("UPDATE abaErwDrucksteuerung SET EmailMaxGroesse = 0.000001 WHERE Mandant = 1 AND ID = 1");
            new ErwDruckBelegeManager(man, ExecuteMode.Email).Execute();

            Assert.Equal(2L, (long)Queue(man).IstEmailVersendet);
            Assert.Contains("Mail-Anhang ist zu groß", (string)Queue(man).FehlerText);
        }

        // EDR-05
        [Fact]
        public void ReplacePlatzhalterBeleg_FillsTheDocumentFields()
        {
            var man = ErwDruckDatabase.Open();
            var beleg = new Beleg(man, Erfassungsart.Verkauf);
            Assert.True(beleg.Load(1));
            // Each braced placeholder is replaced by a field of the loaded document: year 2026,
            // number 5001, recipient D100 and VK for sales entry; text without placeholders comes
            // back unchanged.
            Assert.Equal("AB_2026-5001_D100_VK", ErwDruckHelper.ReplacePlatzhalterBeleg(man, beleg, "AB_{Belegjahr}-{Belegnummer}_{A0Empfaenger}_{Erfassungsart}", ""));
            Assert.Equal("ohne Platzhalter", ErwDruckHelper.ReplacePlatzhalterBeleg(man, beleg, "ohne Platzhalter", ""));
        }

        // EDR-06
        [Fact]
        public void PrepareSendEMail_AddsTheMailTextToThePrintDocument()
        {
            var file = ErwDruckDatabase.NewFile();
            // One print document in the host's printer-settings JSON: document 1 of type 4000 with
            // its report parameters, including AdresseAuswahl 2, which must come back as a number.
            var json = "[{\"PrintDocumentTypeID\":\"VVB\",\"PrintDocumentType\":4000,\"DmsDocumentLinkIntKey1\":1,\"ReportName\":\"rptVKAuftragsbestaetigung\","
                     + "\"Parameters\":[{\"Name\":\"BelegHandle\",\"Value\":\"1\"},{\"Name\":\"Erfassungsart\",\"Value\":\"4000\"},{\"Name\":\"AdresseAuswahl\",\"Value\":\"2\"}]}]";
            // Passes a plain file rather than an open company, because the host opens the database
            // itself from --db and loads the macro plug-in from the test's output folder.
            var output = Run("--db", file, "--plugin", Dll("belnetor.Sage100.Wawi.ErwDruck.RealTimeData.MacroProcesses"), "macro", "PrepareSendEMail", "_PrinterSettings=" + json);
            Assert.Contains("\"EMailBetreff\":\"Ihre Auftragsbestätigung 2026-5001\"", output);
            Assert.Contains("\"Anrede\":\"Sehr geehrte Damen und Herren\"", output);
            Assert.Contains("\"AdresseAuswahl\":2", output);
        }

        // Rules the queue rests on: only documents of the rule's type are queued; a print process that does not exist and an
        // export rule without a path end as errors on the row.
        [Fact]
        public void QueueRules_TypeFilterAndMissingSettings()
        {
            var man = ErwDruckDatabase.Open();
            // Document 2 has no matching rule, so nothing is queued and the table stays empty.
            ErwDruckHelper.AddErwDruck(man, Erfassungsart.Verkauf, 2, 6, "rptVKAuftragsbestaetigung", "sa");   // VVL: no rule
            Assert.Equal(0L, man.MainDevice.ExecuteScalar<long>("SELECT COUNT(*) FROM abaErwDrucksteuerungBelege"));

            // Points the rule at print process 99, which does not exist, and clears its export
            // path, so the print run and then the export run both end in errors on the same row.
            man.MainDevice.Execute("UPDATE abaErwDrucksteuerung SET DruckprozessTAN = 99, ExportPfad = NULL WHERE Mandant = 1 AND ID = 1");
            ErwDruckHelper.AddErwDruck(man, Erfassungsart.Verkauf, 1, 99, "rptVKAuftragsbestaetigung", "sa");
            new ErwDruckBelegeManager(man, ExecuteMode.Print).Execute();
            Assert.Equal(2L, (long)Queue(man).IstGedruckt);
            Assert.Contains("Kein Druckprozess für die Grundlage 1", (string)Queue(man).FehlerText);

            new ErwDruckBelegeManager(man, ExecuteMode.Export).Execute();
            Assert.Equal(2L, (long)Queue(man).IstExportiert);
            Assert.Contains("Exportpfad für Grundlage 1 nicht angegeben", (string)Queue(man).FehlerText);
        }

        private static string Dll(string name) => Path.Combine(AppDomain.CurrentDomain.BaseDirectory, name + ".dll");

        /// <summary>
        /// Captures the host's console output; the finally block restores the previous writer even
        /// when Main throws, so later tests keep their console.
        /// </summary>
        private static string Run(params string[] args)
        {
            var previous = Console.Out;
            var writer = new StringWriter();
            Console.SetOut(writer);
            try { RenlarexHost.Program.Main(args); }
            finally { Console.SetOut(previous); }
            return writer.ToString();
        }
    }
}
