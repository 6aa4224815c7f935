using System;
using System.IO;
using System.Linq;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Wawi.AbsatzplanKI.RealTimeData.MacroProcesses;
using Dapper;
using Xunit;

namespace AbsatzplanKI.Tests
{
    public class AbsatzplanKIJobTests
    {
        private static readonly string[] Export =
        {
            "_Method=ExportAbsatz", "_ExportFilterModus=1", "_UmsatzExportModus=1", "_NurAktiveArtikel=0", "_ArtikelnummerVon=",
            "_ArtikelnummerBis=", "_ArtikelgruppeVon=", "_ArtikelgruppeBis=", "_ZipFullFilename=aki-export.zip", "_ZipBlobFilename=",
            "_UserName=sa", "_UserNameBezeichnung=Admin", "_UserCompany=Test", "_UserMail=sa@example.org", "_ModelDeepLearning=0",
            "_ModelARIMA=-1", "_ModelSARIMAX=0", "_ModelXGB=0", "_ModelHWES=0", "_ModelEnsembleMean=0", "_ModelGAM=0"
        };

        // AKI-01: the sales history is exported for the forecast service as a ZIP into the blob storage.
        [Fact]
        public void AbsatzExport_WritesZipToBlobStorage()
        {
            using (var man = AkiDatabase.Open(out var blob))
            {
                var result = AkiDatabase.Macro(man, new MacroProcessAbsatzExport(), out var cancel, out var message, Export);
                Assert.False(cancel, message);
                Assert.Equal("aki-export.zip", result.TryGetItem("_ZipBlobFilename").Value);
                var zip = Directory.GetFiles(Path.Combine(blob, "Data"), "aki-export.zip", SearchOption.AllDirectories).Single();
                Assert.True(new FileInfo(zip).Length > 0);
            }
        }

        // AKI-01 for the articles selected in the list (mode Auswahl), given as "nr::id"; with the closing semicolon: the
        // selection is taken and the ZIP is written.
        [Fact]
        public void AbsatzExport_SelectionEndingWithSemicolon()
        {
            using (var man = AkiDatabase.Open(out var blob))
            {
                var args = Export.Select(a => a == "_ExportFilterModus=1" ? "_ExportFilterModus=2" : a)
                    .Concat(new[] { "$Me($IndexSelected).ArtikelnummerAuspraegungId=\"S-100::0\";" }).ToArray();
                AkiDatabase.Macro(man, new MacroProcessAbsatzExport(), out var cancel, out var message, args);
                Assert.False(cancel, message);
                Assert.Single(Directory.GetFiles(Path.Combine(blob, "Data"), "aki-export.zip", SearchOption.AllDirectories));
            }
        }

        // AKI-02: importing a forecast file registers the import (new import number) and stops at the code's own check
        // when it bulk-copies the forecast rows: the stand-in connection is no SqlConnection.
        [Fact]
        public void VorhersageImport_RunsUpToBulkCopyCheck()
        {
            using (var man = AkiDatabase.Open(out _))
            {
                AkiDatabase.Macro(man, new MacroProcessVorhersageImport(), out var cancel, out var message,
                    "_Method=ImportVorhersageCSV", "_Filename=Vorhersage_month.csv");
                Assert.True(cancel);
                Assert.Equal("Only SqlConnection Supported", message);
                var import = man.MainDevice.RealConnection().QuerySingle("select ImportTyp, ImportBenutzer from abaArtikelPlanVorhersagenImport where Mandant = 1 and ImportId = 2");
                Assert.Equal("m", (string)import.ImportTyp);
                Assert.Equal("sa", (string)import.ImportBenutzer);
            }
        }

        // AKI-03: a new ERP sales plan is created from the last forecast import: one monthly position per forecast row of
        // a known article; the row of the unknown article X-999 is reported.
        [Fact]
        public void AbsatzplanImport_CreatesSalesPlan()
        {
            using (var man = AkiDatabase.Open(out _))
            {
                AkiDatabase.Macro(man, new MacroProcessAbsatzplanImport(), out var cancel, out var message,
                    "_Method=Execute", "pImportModus=3", "pAbsatzplanImportKIMethode=0", "pAbsatzplanPlannummer=KI-2027",
                    "pAbsatzplanPlannummerAuswahl=", "pAbsatzplanBezeichnung1=Prognose", "pAbsatzplanMatchcode=KI", "pAbsatzplanPlanart=0",
                    "pAbsatzplanIntervallArt=3", "pAbsatzplanIntervallStartArt=1", "pAbsatzplanPlanstart=2027-01-01", "pAbsatzplanPlanende=2027-12-31", "pAktiv=-1");
                Assert.True(cancel);
                Assert.Equal("Artikelnummer nicht gefunden.", message);
                var conn = man.MainDevice.RealConnection();
                var planId = conn.QuerySingle<int>("select PlanID from ELBELORArtikelplanung where Mandant = 1 and Plannummer = 'KI-2027'");
                var pos = conn.Query("select Artikelnummer, Datum, MengeBasis0 from ELBELORArtikelplanungPositionen where Mandant = 1 and PlanID = @planId order by Datum", new { planId }).ToList();
                Assert.Equal(2, pos.Count);
                Assert.All(pos, p => Assert.Equal("S-100", (string)p.Artikelnummer));
                Assert.Equal(30m, Convert.ToDecimal(pos[0].MengeBasis0));
            }
        }

        // AKI-03 with the XGB model: the monthly plan takes the month's sum of the XGB forecasts (25 + 15 in January).
        [Fact]
        public void AbsatzplanImport_MonthlyXgbForecast()
        {
            using (var man = AkiDatabase.Open(out _))
            {
                AkiDatabase.Macro(man, new MacroProcessAbsatzplanImport(), out var cancel, out var message,
                    "_Method=Execute", "pImportModus=3", "pAbsatzplanImportKIMethode=5", "pAbsatzplanPlannummer=KI-XGB",
                    "pAbsatzplanPlannummerAuswahl=", "pAbsatzplanBezeichnung1=Prognose", "pAbsatzplanMatchcode=KI", "pAbsatzplanPlanart=0",
                    "pAbsatzplanIntervallArt=3", "pAbsatzplanIntervallStartArt=1", "pAbsatzplanPlanstart=2027-01-01", "pAbsatzplanPlanende=2027-12-31", "pAktiv=-1");
                var conn = man.MainDevice.RealConnection();
                var planId = conn.QuerySingle<int>("select PlanID from ELBELORArtikelplanung where Mandant = 1 and Plannummer = 'KI-XGB'");
                var menge = conn.Query<decimal>("select MengeBasis0 from ELBELORArtikelplanungPositionen where Mandant = 1 and PlanID = @planId order by Datum", new { planId }).ToList();
                Assert.Equal(new[] { 40m, 35m }, menge);
            }
        }
    }
}
