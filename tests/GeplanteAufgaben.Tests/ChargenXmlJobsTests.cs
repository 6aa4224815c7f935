using System;
using System.IO;
using System.Linq;
using System.Threading;
using belnetor.GeplanteAufgaben.Chargen.XML;
using belnetor.GeplanteAufgaben.Extensibility;
using belnetor.Sage100.Wawi.ChargenXML.Jobs;
using Dapper;
using Renlarex.OfficeLine.Engine;
using RenlarexHost;
using Xunit;

namespace GeplanteAufgaben.Tests
{
    /// <summary>The batch-XML tasks of 004 (jobs of 051 on 133), started as the runner starts them, on the company of
    /// data/vrnz-xml-seed.sql (K-100/C1 made from R-200/WE-1, whose supplier XML is delivered to the import folder).</summary>
    public class ChargenXmlJobsTests : IDisposable
    {
        private readonly string _dir = Path.Combine(Path.GetTempPath(), "xmltasks-" + Guid.NewGuid().ToString("N"));
        private readonly TaskHandlerCatalog _catalog = new TaskHandlerCatalog();
        private static readonly string Data = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data");

        public ChargenXmlJobsTests()
        {
            Directory.CreateDirectory(Path.Combine(_dir, "import"));
            Directory.CreateDirectory(Path.Combine(_dir, "export"));
            File.Copy(Path.Combine(Data, "S1_lieferung_WE-1.xml"), Path.Combine(_dir, "import", "S1_lieferung_WE-1.xml"));
            _catalog.Add(typeof(ChargeXMLExport).Assembly);
        }

        public void Dispose() => Directory.Delete(_dir, true);

        private Mandant Open()
        {
            var man = HostSession.Open(Path.Combine(_dir, "erp.db"), 1, new[] { Path.Combine(Data, "vrnz-xml-seed.sql") });
            var conn = man.MainDevice.ConnectionAdoNet.RealConnection;
            conn.Execute("UPDATE ELBELORMandanten SET Wert = @Wert WHERE Eigenschaft = 250203837", new { Wert = Path.Combine(_dir, "export") });
            conn.Execute("UPDATE ELBELORMandanten SET Wert = @Wert WHERE Eigenschaft = 250203838", new { Wert = Path.Combine(_dir, "import") });
            return man;
        }

        private void Run(Mandant man, string key, string parameter) =>
            _catalog.Run(key, parameter, man, man.Id, man.MainDevice.ConnectionAdoNet.RealConnection, CancellationToken.None, null);

        // TASK-02, TASK-01: the import task reads the supplier's file, the export task writes the customer's XML of every
        // batch its view names.
        [Fact]
        public void Import_and_export_tasks_write_the_lot_and_the_customers_file()
        {
            using (var man = Open())
            {
                Run(man, "ChargeXMLImport", "");
                Run(man, "ChargeXMLExport", "TableView:=abavwChargeXMLExportTest;StartImport:=0");

                var conn = man.MainDevice.ConnectionAdoNet.RealConnection;
                Assert.Equal("WE-1", conn.QuerySingle<string>("SELECT Charge FROM abaChargeXML WHERE ImportStatus IS NULL"));
                Assert.Equal("C9_K-100_0_C1__.xml", conn.QuerySingle<string>("SELECT ExportDateiname FROM abaChargeXMLExport"));
                Assert.Contains("<ProductNumber>KD-4711</ProductNumber>", File.ReadAllText(Path.Combine(_dir, "export", "C9", "C9_K-100_0_C1__.xml")));
                Assert.Equal(new[] { "Start", "Ende" },
                             conn.Query<string>("SELECT Status FROM abaGeplanteAufgabenLog WHERE TaskKey = 'ChargeXMLExport' AND Status <> 'Fortschritt' ORDER BY ID"));
            }
        }

        // The export task needs a table or view of plain name characters; without one, or with anything else, it fails
        // before any query and writes nothing.
        [Fact]
        public void Export_task_refuses_a_missing_or_unsafe_table_view()
        {
            using (var man = Open())
            {
                Assert.Throws<ArgumentNullException>(() => Run(man, "ChargeXMLExport", "StartImport:=1"));
                Assert.Throws<ArgumentException>(() => Run(man, "ChargeXMLExport", "TableView:=abavwChargeXMLExportTest where 1=1 --"));
                Assert.Equal(0, man.MainDevice.ConnectionAdoNet.RealConnection.QuerySingle<int>("SELECT COUNT(*) FROM abaChargeXMLExport"));
            }
        }

        // RNZ-54: the upload job goes through the pending exports and sends each to the portal address, which cannot be
        // reached here, so the export stays pending without a status.
        [Fact]
        public void Upload_job_leaves_the_export_pending()
        {
            using (var man = Open())
            {
                Run(man, "ChargeXMLExport", "TableView:=abavwChargeXMLExportTest;StartImport:=1");

                var job = new ChargeXMLUploadJob(man, new DateTime(2026, 12, 1));
                job.Execute();

                var row = man.MainDevice.ConnectionAdoNet.RealConnection.QuerySingle("SELECT UploadStatus, UploadDatumUhrzeit FROM abaChargeXMLExport");
                Assert.Null(row.UploadStatus);
                Assert.Null(row.UploadDatumUhrzeit);
                Assert.Single(belnetor.OfficeLine.Wawi.RENROZO.Chargen.XML.XMLContentExportData.GetExportsToUpload(man));
            }
        }
    }
}
