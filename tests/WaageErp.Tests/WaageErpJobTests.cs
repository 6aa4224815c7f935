using System;
using System.IO;
using System.Linq;
using System.Threading;
using belnetor.GeplanteAufgaben.Extensibility;
using belnetor.Sage100.Integration;
using belnetor.Sage100.Wawi.Waage;
using belnetor.Sage100.Wawi.Waage.Helpers;
using belnetor.Sage100.Wawi.Waage.RealTimeData.BusinessProcesses;
using belnetor.Sage100.Wawi.Waage.RealTimeData.Makros;
using Dapper;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.Shared.RealTimeData.Common;
using Xunit;

namespace WaageErp.Tests
{
    /// <summary>The scale jobs on the ERP side (154, 150, 107) and the scale tasks (009 → 044) as the host and the task
    /// runner start them, against the scale and FTP stand-ins.</summary>
    public class WaageErpJobTests
    {
        private static void RunTask(WaageErpRig rig, string key, string parameter)
        {
            var catalog = new TaskHandlerCatalog();
            catalog.Add(typeof(belnetor.GeplanteAufgaben.Waage.Jobs.ImportVerpackVJob).Assembly);
            catalog.Run(key, parameter, rig.Man, rig.Man.Id, rig.Conn, CancellationToken.None, null);
        }

        private static NamedParameters Macro(WaageErpRig rig, MacroProcessBase macro, out bool cancel, out string message, params string[] pairs)
        {
            var prms = new NamedParameters();
            for (int i = 0; i < pairs.Length; i += 2) prms.Add(new NamedParameter(pairs[i], pairs[i + 1]));
            return macro.Run(rig.Man, prms, out cancel, out message);
        }

        // SCALE-16: the order of FA 2001 for the checkweigher: open quantity, numeric article, name cut to 25, batch, net target and tare
        // (gross − net sales weight) in grams, saved as Order_<BelID>.xml in the scale's upload folder.
        [Fact]
        public void VerpackVHelper_builds_and_saves_the_order()
        {
            using (var rig = new WaageErpRig())
            {
                var waage = rig.Waage(3);
                var order = VerpackVHelper.GetOrderOut(rig.Man, waage, 2001, "CH-2001");
                VerpackVHelper.SaveOrdersOut(waage, 2001, order);

                Assert.Equal(160m, order.OrderTarget);
                Assert.Equal(4711, order.Product_No);
                Assert.Equal("KAFFEE 500G VAKUUMPACKUNG", order.Product_Name);
                Assert.Equal(500m, order.Product_Target);
                Assert.Equal(50m, order.Tare);
                Assert.Equal(TareMode.Field, order.Taremode);
                var xml = File.ReadAllText(Path.Combine(rig.Transfer, "WaageUpload", "03", "Order_2001.xml"));
                Assert.StartsWith("<MW18-21649>", xml.Substring(xml.IndexOf("<MW18", StringComparison.Ordinal)));
                Assert.Contains("<ChargeNo>CH-2001</ChargeNo>", xml);
                Assert.Contains("<Taremode>2</Taremode>", xml);
            }
        }

        // TASK-18 (SCALE-17, SCALE-19, SCALE-22): the task UploadVerpackVJob turns the queued start of FA 2001 into its
        // order file (batch from the order's user field), marks the command and uploads the file to the scale's FTP
        // folder as Order.xml, the local file going to Archiv; the start command itself is refused by the driver.
        [Fact]
        public void Task_UploadVerpackVJob_generates_and_uploads_the_order()
        {
            using (var rig = new WaageErpRig())
            {
                rig.Conn.Execute("DELETE FROM abaWaageSendCommand WHERE WaageCommand IN ('pause', 'ENDE')");
                RunTask(rig, "UploadVerpackVJob", $"UploadPath:={Path.Combine(rig.Transfer, "WaageUpload")};FileExtension:=xml");

                var uploaded = File.ReadAllText(Path.Combine(rig.FtpFolder, "Order.xml"));
                Assert.Contains("<OrderNo>2001</OrderNo>", uploaded);
                Assert.Contains("<ChargeNo>CH-2001</ChargeNo>", uploaded);
                var folder = Path.Combine(rig.Transfer, "WaageUpload", "03");
                Assert.False(File.Exists(Path.Combine(folder, "Order_2001.xml")));
                Assert.Single(Directory.GetFiles(Path.Combine(folder, "Archiv"), "Order_2001_*.xml"));
                // scale 1 has no FTP path: its start stays queued
                Assert.Equal(new[] { 1L }, rig.Conn.Query<long>("SELECT WaageId FROM abaWaageSendCommand WHERE VerarbeitetAm IS NULL"));
            }
        }

        // SCALE-21: start/pause/end of an order go to the scale with retries; every driver refuses VerpackV commands,
        // so the task stops at the first pause (the start before it is done and marked).
        [Fact]
        public void Checkweigher_commands_are_refused_by_the_driver()
        {
            using (var rig = new WaageErpRig())
            {
                var waage = rig.Waage(3);
                Assert.Throws<NotSupportedException>(() => WaageHelper.WaageCommandStart(waage, 2001, 3));
                Assert.Throws<NotSupportedException>(() => WaageHelper.WaageCommandEnde(waage, 2001, 3));

                Assert.Throws<NotSupportedException>(() => RunTask(rig, "UploadVerpackVJob", $"UploadPath:={Path.Combine(rig.Transfer, "WaageUpload")};FileExtension:=xml"));
                Assert.Equal(new[] { "pause", "ENDE", "start" }, rig.Conn.Query<string>("SELECT WaageCommand FROM abaWaageSendCommand WHERE VerarbeitetAm IS NULL ORDER BY ID"));
                Assert.True(File.Exists(Path.Combine(rig.Transfer, "WaageUpload", "03", "Order_2001.xml")));
            }
        }

        // TASK-17 (SCALE-18): the task ImportVerpackVJob fetches the checkweigher's result files from its FTP folder
        // (deleting them there), imports statistic and single weighings and archives the files.
        [Fact]
        public void Task_ImportVerpackVJob_downloads_and_imports_the_results()
        {
            using (var rig = new WaageErpRig())
            {
                Directory.CreateDirectory(Path.Combine(rig.Transfer, "Archiv"));
                foreach (var f in new[] { "Statistik_2001.xml", "Gewichte_2001.xml" })
                    File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", "ftp", f), Path.Combine(rig.FtpFolder, f));

                RunTask(rig, "ImportVerpackVJob", $"ImportPath:={rig.Transfer};FileExtension:=xml");

                Assert.Empty(Directory.GetFiles(rig.FtpFolder));
                var stat = rig.Conn.QuerySingle("SELECT Mandant, OrderNo, ChargeNo, TotCnt, OkCnt, Average, Taremode FROM dalnoViaVerpackVStatistic");
                Assert.Equal("2001", (string)stat.OrderNo);
                Assert.Equal(3L, (long)stat.TotCnt);
                Assert.Equal(499.2m, Convert.ToDecimal(stat.Average));
                Assert.Equal(2L, (long)stat.Taremode);
                Assert.Equal(new[] { 501m, 500m, 496.5m }, rig.Conn.Query<decimal>("SELECT Net FROM dalnoViaVerpackVOrder ORDER BY AlibiNr"));
                Assert.Equal(2, Directory.GetFiles(Path.Combine(rig.Transfer, "Archiv")).Length);
            }
        }

        // TASK-19 (SCALE-20): the task PrintWiegescheinJob prints the slip of every logged weighing that asks for one
        // and marks it printed; printed ones and weighings without slip are left alone.
        [Fact]
        public void Task_PrintWiegescheinJob_prints_and_marks_the_open_slips()
        {
            using (var rig = new WaageErpRig())
            {
                var printDir = Path.Combine(rig.Dir, "print");
                Environment.SetEnvironmentVariable("BELNETOR_PRINT_DIR", printDir);
                try { RunTask(rig, "PrintWiegescheinJob", ""); }
                finally { Environment.SetEnvironmentVariable("BELNETOR_PRINT_DIR", null); }

                var prints = Directory.GetFiles(printDir).Select(File.ReadAllText).ToList();
                Assert.Equal(2, prints.Count);
                Assert.All(prints, p => Assert.Contains("Report: rptWiegeschein_A4.100000023.Waage", p));
                Assert.Contains(prints, p => p.Contains("rpProtokollId = 101"));
                Assert.Contains(prints, p => p.Contains("rpProtokollId = 102"));
                Assert.Equal(new[] { "101|-1", "102|-1", "103|-1", "104|0" },
                             rig.Conn.Query<string>("SELECT ProtokollId || '|' || Gedruckt FROM abaWaageProtokoll ORDER BY ProtokollId"));
            }
        }

        // SCALE-23: the scale licence (app 36 "WaageAnbindung", device licence "Anzahl der Waage") is refused.
        [Fact]
        public void Licence_is_refused()
        {
            using (var rig = new WaageErpRig())
            {
                var errors = new ApplicationStateInfo();
                var lic = Security.GetLicense(rig.Man, 36, "WaageAnbindung", 2, false, true, "Anzahl der Waage", true, errors);
                Assert.False(lic.bIstVollversion);
                Assert.Contains("keine Lizenz", errors.GetDescriptionSummary());
            }
        }

        // SCALE-25: macro ConvertParameterToCustomize turns a tare weight into the barcode command value and the place of
        // its decimal point (trailing zeros count), a reference count into its number (it wins over the tare); without
        // the target parameter or without either source it cancels.
        [Fact]
        public void ConvertParameterToCustomize_rules()
        {
            using (var rig = new WaageErpRig())
            {
                var r = Macro(rig, new ConvertParameterToCustomize(), out var cancel, out _, "_WiegeParameterCustomize", "", "_Taragewicht", "1.50");
                Assert.False(cancel);
                Assert.Equal("150", r.TryGetItem("_WiegeParameterCustomize").Value);
                Assert.Equal("2", r.TryGetItem("_WiegeCommandSuffix").Value);

                r = Macro(rig, new ConvertParameterToCustomize(), out cancel, out _, "_WiegeParameterCustomize", "", "_Taragewicht", "0.075", "_Referenzanzahl", "25");
                Assert.Equal("25", r.TryGetItem("_WiegeParameterCustomize").Value);

                Macro(rig, new ConvertParameterToCustomize(), out cancel, out _, "_Taragewicht", "1");
                Assert.True(cancel);
                Macro(rig, new ConvertParameterToCustomize(), out cancel, out var message, "_WiegeParameterCustomize", "");
                Assert.True(cancel);
                Assert.Contains("Einer der Parameter nicht angegeben.", message);
            }
        }

        // SCALE-26: macro WaageConnectionValidate reads the scale once; a scale that answers passes, one that does not
        // answer and an unknown scale cancel.
        [Fact]
        public void WaageConnectionValidate_checks_the_scale()
        {
            using (var rig = new WaageErpRig())
            {
                Macro(rig, new WaageConnectionValidate(), out var cancel, out var message, "_WaageId", "1");
                Assert.False(cancel, message);

                Macro(rig, new WaageConnectionValidate(), out cancel, out _, "_WaageId", "99");
                Assert.True(cancel);

                rig.Scale.Dispose();
                Macro(rig, new WaageConnectionValidate(), out cancel, out _, "_WaageId", "1");
                Assert.True(cancel);
            }
        }

        // SCALE-27: the driver pick list lists the scale drivers beside belnetor.Waage.dll with their display names.
        [Fact]
        public void WaageProviders_lists_the_drivers()
        {
            using (var rig = new WaageErpRig())
            {
                var rows = new WaageProviders().Run(rig.Man, new NamedParameters(), null);
                Assert.Contains(rows, r => (string)r["Title"] == "Mettler Toledo ICS4(6)"
                                           && ((string)r["Provider"]).StartsWith("belnetor.Waage.MettlerToledo, "));
            }
        }

        // SCALE-28: the weighing-slip report list comes from the AppDesigner reports named rptWiegeschein.
        [Fact]
        public void ReportWiegeschein_lists_the_slip_reports()
        {
            using (var rig = new WaageErpRig())
            {
                var row = Assert.Single(new ReportWiegeschein().Run(rig.Man, new NamedParameters(), null));
                Assert.Equal("rptWiegeschein_A4.100000023.Waage", row["Report"]);
                Assert.Equal("rptWiegeschein", row["Title"]);
            }
        }

        // Rules of the order and the command queue: only numeric article numbers go to the scale; the queue of a scale
        // holds its unprocessed commands only, a command without scale counts as scale 0.
        [Fact]
        public void Order_and_queue_rules()
        {
            using (var rig = new WaageErpRig())
            {
                var ex = Assert.Throws<NotSupportedException>(() => VerpackVHelper.GetOrderOut(rig.Man, rig.Waage(3), 2002, "CH-2002"));
                Assert.Equal("Nur nummerische Artikelnummern erlaubt.", ex.Message);

                rig.Conn.Execute("INSERT INTO abaWaageSendCommand (Mandant, BelId, WaageId, WaageCommand) VALUES (1, 2001, NULL, 'start')");
                var queue = WaageCommandData.Get(rig.Man, 3).ToList();
                Assert.Equal(new[] { "Start", "pause", "ENDE" }, queue.Select(c => c.WaageCommand));
                WaageCommandData.SetImportiertKennzeichen(rig.Man, queue[0]);
                Assert.Equal(2, WaageCommandData.Get(rig.Man, 3).Count());
                Assert.Single(WaageCommandData.Get(rig.Man, 0));
            }
        }

        // Error paths of the import: a file whose name is already in Archiv is refused and moved to Fail; a result file
        // that cannot be read goes to Fail with a text file holding the error; other files stay where they are.
        [Fact]
        public void Import_error_paths()
        {
            using (var rig = new WaageErpRig())
            {
                var archiv = Directory.CreateDirectory(Path.Combine(rig.Transfer, "Archiv")).FullName;
                File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", "ftp", "Statistik_2001.xml"), Path.Combine(rig.Transfer, "Statistik_2001.xml"));
                File.WriteAllText(Path.Combine(archiv, "Statistik_2001_20261218010101.xml"), "");
                File.WriteAllText(Path.Combine(rig.Transfer, "Gewichte_2002.xml"), "<MW18-21649><Sample><Net>x</Net></Sample>");
                File.WriteAllText(Path.Combine(rig.Transfer, "Order.xml"), "<MW18-21649/>");

                var manager = new VerpackVManager(rig.Man, "xml");
                manager.AddPath(rig.Transfer);
                manager.Import();

                var errors = manager.Errors.GetDescriptionSummary();
                Assert.Contains("bereits importiert", errors);
                Assert.Contains("Gewichte_2002.xml", errors);
                var fail = Directory.GetFiles(Path.Combine(rig.Transfer, "Fail")).Select(Path.GetFileName).ToList();
                Assert.Contains(fail, f => f.StartsWith("Statistik_2001_") && f.EndsWith(".xml"));
                Assert.Contains(fail, f => f.StartsWith("Gewichte_2002_") && f.EndsWith(".txt"));
                Assert.True(File.Exists(Path.Combine(rig.Transfer, "Order.xml")));
                Assert.Equal(0, rig.Conn.QuerySingle<int>("SELECT COUNT(*) FROM dalnoViaVerpackVStatistic"));
            }
        }

        // A file whose name is only the start of an archived name (Statistik_200 vs Statistik_2001_...) is not yet imported.
        [Fact]
        public void Import_prefix_of_archived_name_is_new()
        {
            using (var rig = new WaageErpRig())
            {
                var archiv = Directory.CreateDirectory(Path.Combine(rig.Transfer, "Archiv")).FullName;
                File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", "ftp", "Statistik_2001.xml"), Path.Combine(rig.Transfer, "Statistik_200.xml"));
                File.WriteAllText(Path.Combine(archiv, "Statistik_2001_20261218010101.xml"), "");
                var manager = new VerpackVManager(rig.Man, "xml");
                manager.AddPath(rig.Transfer);
                manager.Import();
                Assert.DoesNotContain("bereits importiert", manager.Errors.GetDescriptionSummary());
            }
        }
    }
}
