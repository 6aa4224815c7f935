using System;
using System.IO;
using System.Linq;
using belnetor.OfficeLine.Integration.Print;
using belnetor.OfficeLine.Wawi.ExcelHelper;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Print;
using belnetor.Sage100.RealTimeData.ClientLibrary;
using belnetor.Sage100.RealTimeData.Helper;
using belnetor.Sage100.RealTimeData.Macros;
using belnetor.Sage100.RealTimeData.Makros;
using Renlarex.Core.MultiUser;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Wawi.Tools;
using Renlarex.Shared.RealTimeData.Common;
using Xunit;

namespace Print.Tests
{
    public class PrintJobTests
    {
        private const string PrintSeed = "print-seed.sql";
        private const string RtdSeed = "rtd-seed.sql";
        private const string Print012Seed = "print012-seed.sql";

        private static NamedParameters Prms(params string[] pairs)
        {
            var p = new NamedParameters();
            foreach (var kv in pairs) p.Add(new NamedParameter(kv.Substring(0, kv.IndexOf('=')), kv.Substring(kv.IndexOf('=') + 1)));
            return p;
        }

        private static string Value(NamedParameters p, string name) => p.TryGetItem(name)?.Value;

        private static string WithPrintDir(Func<string, string> run, out string[] printed)
        {
            var dir = TestHost.NewDir();
            var old = Environment.GetEnvironmentVariable("BELNETOR_PRINT_DIR");
            Environment.SetEnvironmentVariable("BELNETOR_PRINT_DIR", dir);
            try
            {
                var output = run(dir);
                printed = Directory.GetFiles(dir).OrderBy(f => f).ToArray();
                return output;
            }
            finally { Environment.SetEnvironmentVariable("BELNETOR_PRINT_DIR", old); }
        }

        // CORE-42: the print process of document 4711 (process 5, invoice in two copies) goes to the report engine, the
        // print mark is written and the document counts as printed.
        [Fact]
        public void PrintDruckProzess_PrintsCopiesAndMarksDocument()
        {
            var db = TestHost.NewFile(PrintSeed);
            var output = WithPrintDir(_ => TestHost.Run(db, "invoke", "belnetor.Sage100.Integration.Print.PrintEngine.PrintDruckProzess", "Normal", "5", "sa", "{BelegHandle=4711;Erfassungsart=4000}"), out var printed);
            Assert.Contains("PrintDruckProzess = True", output);
            Assert.Equal(2, printed.Length);
            Assert.Contains("Printer: Buero-Laser", File.ReadAllText(printed[0]));
            Assert.Equal(2, TestHost.Scalar<int>(db, "select Status from KHKVKBelege where Mandant = 1 and BelID = 4711"));
            Assert.Equal(1, TestHost.Scalar<int>(db, "select Druckkennzeichen from ELBELORDruckbelegeKennzeichen where BelID = 4711 and BerichtName = 'rptVKRechnung.Sage.Wawi'"));
        }

        // CORE-43: a printed document gets status 2 and the process it was printed with.
        [Fact]
        public void SetKennzeichenGedruckt_SetsStatusAndProcess()
        {
            var db = TestHost.NewFile(PrintSeed);
            using (var man = TestHost.Open(db))
            {
                DruckbelegKennzeichenData.SetKennzeichenGedruckt(man, 4711, Erfassungsart.Verkauf, 9);
                Assert.Equal(2, man.MainDevice.QueryFirstOrDefault<int>("select Status from KHKVKBelege where BelID = 4711"));
                Assert.Equal(9, man.MainDevice.QueryFirstOrDefault<int>("select Druckprozess from KHKVKBelege where BelID = 4711"));
            }
        }

        // CORE-45: the daily licence value is the year's two digits followed by the day of the year.
        [Fact]
        public void LicenseDayOfYear_GivesYearAndDay()
        {
            using (var man = TestHost.Open(TestHost.NewFile()))
            {
                var result = new LicenseDayOfYear().Run(man, Prms("_LicenseValue=0"), out var cancel, out _);
                Assert.False(cancel);
                Assert.Equal(DateTime.Now.ToString("yy") + DateTime.Now.DayOfYear, Value(result, "_LicenseValue"));
                new LicenseDayOfYear().Run(man, Prms(), out cancel, out var message);
                Assert.True(cancel);
                Assert.Contains("_LicenseValue", message);
            }
        }

        // CORE-46: a password encrypted by the macro decrypts to itself.
        [Fact]
        public void Passwort_EncryptDecrypt()
        {
            // the key and IV of 152's TrippleDESCSP (the first commit's are redacted placeholders)
            var rnd = new Random(7);
            byte[] Bytes(int n) { var b = new byte[n]; rnd.NextBytes(b); return b; }
            Environment.SetEnvironmentVariable("BELNETOR_TRIPLEDES_KEY", Convert.ToBase64String(Bytes(24)));
            Environment.SetEnvironmentVariable("BELNETOR_TRIPLEDES_IV", Convert.ToBase64String(Bytes(8)));
            using (var man = TestHost.Open(TestHost.NewFile()))
            {
                var enc = new Passwort().Run(man, Prms("_Method=EncryptPasswort", "_PasswordInput=geheim", "_PasswordOutput="), out var cancel, out var msg);
                Assert.False(cancel, msg);
                var cipher = Value(enc, "_PasswordOutput");
                Assert.NotEqual("geheim", cipher);
                var dec = new Passwort().Run(man, Prms("_Method=DecryptPasswort", "_PasswordInput=" + cipher, "_PasswordOutput="), out cancel, out msg);
                Assert.False(cancel, msg);
                Assert.Equal("geheim", Value(dec, "_PasswordOutput"));
            }
        }

        // CORE-47: the dictionary template of a language is imported into the company's dictionary.
        [Fact]
        public void ImportDictionary_CopiesTemplate()
        {
            var db = TestHost.NewFile(RtdSeed);
            using (var man = TestHost.Open(db))
            {
                new ImportDictionary().Run(man, Prms("_Sprache=en"), out var cancel, out var msg);
                Assert.False(cancel, msg);
            }
            Assert.Equal("Delivery note,Invoice", TestHost.Scalar<string>(db, "select group_concat(Uebersetzung) from (select l.Uebersetzung from abaDictionary d join abaDictionaryLanguages l on l.AusdruckID = d.ID where l.Sprache = 'en' order by d.Ausdruck)"));
        }

        // CORE-48: a stored procedure runs with the form's parameters (_Parameter<Name>).
        [Fact]
        public void ExecuteSqlStoredProcedure_Simple()
        {
            var db = TestHost.NewFile(RtdSeed);
            using (var man = TestHost.Open(db))
            {
                new ExecuteSqlStoredProcedure().Run(man, Prms("_Method=Simple", "_StoredProcedure=abaspRtdTestLog", "_UseTransaction=false", "_ParameterText=Hallo", "_ParameterBenutzer=sa"), out var cancel, out var msg);
                Assert.False(cancel, msg);
                Assert.Equal("Hallo", man.MainDevice.QueryFirstOrDefault<string>("select Meldung from abaRtdTestLog where Benutzer = 'sa'"));
            }
        }

        // CORE-49: only document types of the capture type that exist stay in the list; the added one joins it.
        [Fact]
        public void AbfBelegartenValidate_KeepsExistingTypes()
        {
            using (var man = TestHost.Open(TestHost.NewFile(PrintSeed)))
            {
                var result = new AbfBelegartenValidate().Run(man, Prms("_Erfassungsart=4000", "_AbfBelegarten=vre; XXX"), out var cancel, out var msg);
                Assert.False(cancel, msg);
                Assert.Equal("VRE", Value(result, "_AbfBelegarten"));
            }
        }

        // CORE-50: a user preference written by the macro is read back; a company property is read with its type.
        [Fact]
        public void Preferences_AndMandantProperty()
        {
            using (var man = TestHost.Open(TestHost.NewFile(RtdSeed)))
            {
                new GetSetPreferences().Run(man, Prms("_Method=Schreiben", "_FormName=Artikel", "_PreferenceSpalte=7"), out var cancel, out var msg);
                Assert.False(cancel, msg);
                var read = new GetSetPreferences().Run(man, Prms("_Method=Lesen", "_FormName=Artikel", "_PreferenceSpalte="), out cancel, out msg);
                Assert.False(cancel, msg);
                Assert.Equal("7", Value(read, "_Spalte"));
                var prop = new GetMandantProperty().Run(man, Prms("_ManProp=40029", "_ManPropValueType=2", "_ManPropValue="), out cancel, out msg);
                Assert.False(cancel, msg);
                Assert.Equal("4", Value(prop, "_ManPropValue"));

                // a preference that cannot be written is reported, not shown as success
                man.MainDevice.GenericConnection.ExecuteNonQuery("DROP TABLE USysUserPreferences");
                new GetSetPreferences().Run(man, Prms("_Method=Schreiben", "_FormName=Artikel", "_PreferenceSpalte=8"), out cancel, out msg);
                Assert.True(cancel);
                Assert.NotEmpty(msg);
            }
        }

        // CORE-51: the client's printers are handed back in _ClientPrinters (";"-separated, empty without a print system).
        [Fact]
        public void ClientLibraryDrucker_GetPrinters()
        {
            var output = TestHost.Run(TestHost.NewFile(), "--plugin", typeof(ClientLibraryDrucker).Assembly.Location, "call", "ClientLibraryDrucker", "GetPrinters");
            Assert.Contains("call ClientLibraryDrucker.GetPrinters = \"\"", output);
            Assert.Contains("_ClientPrinters = ", output);
        }

        // CORE-52: choosing a batch in the stock assistant fills its expiry date and text from the batch master.
        [Fact]
        public void GarritixLagerassistent_FillsBatch()
        {
            var output = TestHost.Run(TestHost.NewFile("lager-seed.sql"), "--plugin", typeof(belnetor.Sage100.RealTimeData.GarritixHandler).Assembly.Location,
                "garritix", "AbLagerbuchungLagerassistent", "Artikelnummer=A-100", "AuspraegungId=0", "Charge=CH-1");
            Assert.Contains("2027", output);
            Assert.Contains("Ernte 2026", output);
        }

        // CORE-53: keys of the AppDesigner context are Base64 parts joined by ";", and decode back.
        [Fact]
        public void KeyHelper_EncodeDecode()
        {
            var encoded = DataContainerHelper.EncodeKeys(new[] { "A", "B" });
            Assert.Equal("QQ==;Qg==", encoded);
            Assert.Equal(new[] { "A", "B" }, DataContainerHelper.DecodeKeys("'" + encoded + "'"));
            Assert.Equal(new[] { "0" }, DataContainerHelper.DecodeKeys(null));
        }

        // CORE-54: the batch job of the older print engine prints every unprinted sales document: its steps are built
        // from the type's standard process, exported in order (the batch-print step is skipped) and marked printed.
        [Fact]
        public void ExecutePrintJob_Sales()
        {
            var db = TestHost.NewFile(Print012Seed);
            var export = TestHost.NewDir();
            var output = WithPrintDir(_ => TestHost.Run(db, "--plugin", typeof(PrintHelper).Assembly.Location, "invoke", "belnetor.OfficeLine.Integration.Print.PrintHelper.ExecutePrintJob", db, "1", "sa", "", export, "true", "false", "10", "pdf"), out var printed);
            Assert.Contains("rc=0", output);
            Assert.Equal(new[] { "rptVkRechnung.Sage.Wawi", "rptVkLieferschein.Sage.Wawi" }, printed.Select(f => File.ReadLines(f).First().Substring("Report: ".Length)).ToArray());
            Assert.Equal(2, TestHost.Scalar<int>(db, "select Status from KHKVKBelege where BelID = 4801"));
            Assert.Equal(7, TestHost.Scalar<int>(db, "select Druckprozess from KHKVKBelege where BelID = 4801"));
            Assert.Equal("7,7,6", string.Join(",", TestHost.Scalar<string>(db, "select group_concat(Druckkennzeichen) from (select Druckkennzeichen from ELBELORDruckbelegeKennzeichen where BelID = 4801 order by Druckindex)")));
            // the parked document is not printed
            Assert.Equal(0, TestHost.Scalar<int>(db, "select Status from KHKVKBelege where BelID = 4802"));
            Assert.Equal(0, TestHost.Scalar<int>(db, "select count(*) from ELBELORDruckbelegeKennzeichen where BelID = 4802"));
        }

        // CORE-55: the Excel export reads the query, then stops at the OLE DB provider (Windows COM, not in Mono).
        [Fact]
        public void ExcelExport_StopsAtOleDb()
        {
            using (var man = TestHost.Open(TestHost.NewFile(PrintSeed)))
            {
                var errors = new ApplicationStateInfo();
                var file = Path.Combine(TestHost.NewDir(), "belege.xls");
                var ex = Assert.Throws<NotImplementedException>(() => ExcelHelper.ExportOfficeLineQryToExcel(man, "select BelID, Belegkennzeichen from KHKVKBelege", ExcelHelper.CreateXlConnString1(false, file), file, "Belege", true, errors));
                Assert.Contains("OleDb", ex.Message);
            }
        }
    
        // 012 rules: a missing export folder stops the job; a batch size of 0 prints nothing; a document held by another
        // user and a run while another one holds "PrintService" are left unprinted; purchase orders mark their production
        // orders printed.
        [Fact]
        public void ExecutePrintJob_Rules()
        {
            var db = TestHost.NewFile(Print012Seed);
            var export = TestHost.NewDir();
            var ex = Assert.Throws<Exception>(() => PrintHelper.ExecutePrintJob(db, 1, "sa", "", Path.Combine(export, "fehlt"), true, false, 10, "pdf"));
            Assert.Contains("existiert nicht", ex.Message);

            WithPrintDir(_ => { PrintHelper.ExecutePrintJob(db, 1, "sa", "", export, true, false, 0, "pdf"); return null; }, out var printed);
            Assert.Empty(printed);
            Assert.Equal(0, TestHost.Scalar<int>(db, "select Status from KHKVKBelege where BelID = 4801"));

            using (var other = TestHost.Open(db))
            {
                using (other.MultiUserServiceMain.AquireSemaphore("PrintService", "PrintService", SemaphoreLockMode.Exclusive))
                    WithPrintDir(_ => { PrintHelper.ExecutePrintJob(db, 1, "sa", "", export, true, false, 10, "pdf"); return null; }, out printed);
                Assert.Empty(printed);
                using (other.MultiUserServiceMain.AquireSemaphore("Beleg (VK)", "4801", SemaphoreLockMode.Write))
                    WithPrintDir(_ => { PrintHelper.ExecutePrintJob(db, 1, "sa", "", export, true, false, 10, "pdf"); return null; }, out printed);
                Assert.Empty(printed);
            }
            Assert.Equal(0, TestHost.Scalar<int>(db, "select Status from KHKVKBelege where BelID = 4801"));

            WithPrintDir(_ => { PrintHelper.ExecutePrintJob(db, 1, "sa", "", export, false, false, 10, "pdf"); return null; }, out printed);
            Assert.Single(printed);
            Assert.Equal(2, TestHost.Scalar<int>(db, "select Status from KHKEKBelege where BelID = 5801"));
            Assert.Equal(-1, TestHost.Scalar<int>(db, "select IstGedruckt from ELBELORPpsFaBelege where BelID = 1001"));
        }

        // 035: the standard process of the document type exports to the given file; a type without a standard process
        // and an unknown process number print nothing.
        [Fact]
        public void PrintEngine_StandardProcessAndMissingProcess()
        {
            using (var man = TestHost.Open(TestHost.NewFile(PrintSeed)))
            {
                var dir = TestHost.NewDir();
                var engine = new belnetor.Sage100.Integration.Print.PrintEngine();
                Assert.True(engine.ExportDruckProzessStandard(man, DruckProcessTyp.Normal, "VRE", null, "sa", dir, "R4711", "pdf", Prms("BelegHandle=4711", "Erfassungsart=4000")));
                Assert.NotEmpty(Directory.GetFiles(dir));
                Assert.False(engine.PrintDruckProzessStandard(man, DruckProcessTyp.Normal, "VLI", null, "sa", Prms("BelegHandle=4711", "Erfassungsart=4000")));
                Assert.False(engine.PrintDruckProzess(man, DruckProcessTyp.Normal, 99, "sa", Prms("BelegHandle=4711", "Erfassungsart=4000")));
            }
        }

        // 040: a procedure that does not exist is refused with a message; a macro without its required parameter cancels.
        [Fact]
        public void Macros_ErrorPaths()
        {
            using (var man = TestHost.Open(TestHost.NewFile(RtdSeed)))
            {
                new ExecuteSqlStoredProcedure().Run(man, Prms("_Method=Simple", "_StoredProcedure=abaspGibtEsNicht", "_UseTransaction=false"), out var cancel, out var msg);
                Assert.True(cancel);
                Assert.Contains("existiert nicht", msg);
                new Passwort().Run(man, Prms("_Method=EncryptPasswort"), out cancel, out msg);
                Assert.True(cancel);
                Assert.Contains("_PasswordInput", msg);
                new AbfBelegartenValidate().Run(man, Prms("_AbfBelegarten=VRE"), out cancel, out msg);
                Assert.True(cancel);
            }
        }
    
        private class Zahlen
        {
            public decimal Menge { get; set; }
            public double Gewicht { get; set; }
        }

        // 040: container values with a fractional part reach decimal and double properties unchanged, also where the
        // culture writes a decimal comma (1.5 stays 1.5, not 15).
        [Fact]
        public void ContainerToObject_Nachkommastellen()
        {
            var old = System.Threading.Thread.CurrentThread.CurrentCulture;
            System.Threading.Thread.CurrentThread.CurrentCulture = new System.Globalization.CultureInfo("de-DE");
            try
            {
                var container = new Renlarex.Core.Data.DataContainer();
                container.Fill("Menge", 1.5m);
                container.Fill("Gewicht", 2.25d);
                var zahlen = new Zahlen();
                belnetor.Sage100.RealTimeData.ProxyBase.ContainerToObject(container, typeof(Zahlen).GetProperties(), zahlen, "");
                Assert.Equal(1.5m, zahlen.Menge);
                Assert.Equal(2.25d, zahlen.Gewicht);
            }
            finally { System.Threading.Thread.CurrentThread.CurrentCulture = old; }
        }

        // 012 export of one document: a document type whose export mode is "no export" counts as done without printing;
        // with "always" the export reads the extended print settings (012's abaErwDrucksteuerungGrundlagen; no row here)
        // and reports failure.
        [Fact]
        public void PrintFunctionsAbf_ExportModus()
        {
            var db = TestHost.NewFile(Print012Seed);
            using (var man = TestHost.Open(db))
            {
                var beleg = new Renlarex.OfficeLine.Wawi.BelegEngine.Beleg(man, Erfassungsart.Verkauf);
                Assert.True(beleg.Load(4801));
                var print = new PrintFunctionsAbf();
                print.New(man, beleg);
                WithPrintDir(_ => { Assert.True(print.ExportToFile(1)); return null; }, out var printed);
                Assert.Empty(printed);
            }
            using (var man = TestHost.Open(db))
            {
                // a type of its own: 011 caches a document type's user fields for the life of the process
                man.MainDevice.Execute("insert into ELBELORVKBelegarten (Kennzeichen, Bezeichnung, USER_ExportModus) values ('VFX', 'Rechnung Export', 1)");
                man.MainDevice.Execute("update ELBELORVKBelege set Belegkennzeichen = 'VFX' where BelID = 4802");
                var beleg = new Renlarex.OfficeLine.Wawi.BelegEngine.Beleg(man, Erfassungsart.Verkauf);
                Assert.True(beleg.Load(4802));
                var print = new PrintFunctionsAbf();
                print.New(man, beleg);
                Assert.False(print.ExportToFile(1));
            }
        }
    }
}
