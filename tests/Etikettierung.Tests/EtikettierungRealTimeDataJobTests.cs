/*
 * Tests the label macros of the RealTimeData jobs. Each test builds named parameters the way the
 * host does and runs a macro on a database that EtiDatabase.Open builds from the given SQL
 * scripts. It then checks the parameters the macro returns, its cancel flag and message, or rows
 * counted in the database afterwards. Two tests go through manager classes instead: they read an
 * item, change it and write it back. The last test also reads the print file that the report
 * engine left in the folder from EtiDatabase.NewOutputFolder.
 */
using System.Linq;
using belnetor.Sage100.Wawi.Etikettierung.RealTimeData.MacroProcesses;
using belnetor.Sage100.Wawi.Etikettierung.RealTimeData.MacrosProcessess;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.Shared.RealTimeData.Common;
using Xunit;

namespace Etikettierung.Tests
{
    /// <summary>One test per job of the labels' RealTimeData (063) through the macro calls the host makes.</summary>
    public class EtikettierungRealTimeDataJobTests
    {
        /// <summary>
        /// Runs a macro as the host would. The returned collection carries the values the macro
        /// wrote back, so callers pass empty placeholders such as "_Bericht=" for every output they
        /// want to read.
        /// </summary>
        private static NamedParameters Run(MacroProcessBase macro, Mandant man, out bool cancel, out string message, params string[] nameValues)
        {
            var parameters = new NamedParameters();
            // The name is the text before the first '=' and the value is everything after it, so
            // values may contain '='. For example, "a=b=c" gives name "a" and value "b=c". A
            // string without '=' gets IndexOf -1, so Substring(0) makes the whole string both name
            // and value.
            parameters.AddRange(nameValues.Select(nv => new NamedParameter(nv.Split('=')[0], nv.Substring(nv.IndexOf('=') + 1))));
            return macro.Run(man, parameters, out cancel, out message);
        }

        /// <summary>
        /// First throws when the name is absent, so every value check also proves the macro
        /// returned that parameter.
        /// </summary>
        private static string Value(NamedParameters p, string name) => p.First(x => x.Name == name).Value;

        // ETI-18
        [Fact]
        public void UserReportAndPrinterAreReadForTheModeOrTheMacroCancels()
        {
            var man = EtiDatabase.Open("eti-seed.sql");
            // Mode 3 for user sa has a report and printer in the seed, and they are written into
            // the empty _Bericht and _Drucker placeholders.
            var p = Run(new GetUserReportPrinter(), man, out var cancel, out _, "_Username=sa", "_EtikettMode=3", "_Bericht=", "_Drucker=");
            Assert.False(cancel);
            Assert.Equal("Artikeletikett", Value(p, "_Bericht"));
            Assert.Equal("Zebra-01", Value(p, "_Drucker"));

            // Mode 4 has no assignment for sa, so the macro cancels with a message and leaves
            // _Bericht empty.
            p = Run(new GetUserReportPrinter(), man, out cancel, out var message, "_Username=sa", "_EtikettMode=4", "_Bericht=", "_Drucker=");
            Assert.True(cancel);
            Assert.Contains("Keinen Bericht und Drucker", message);
            Assert.Equal("", Value(p, "_Bericht"));
        }

        // ETI-19
        [Fact]
        public void LabelsOfTheConnectionAndPrintJobAreMarkedPrinted()
        {
            var man = EtiDatabase.Open("eti-seed.sql");
            // Only the label of connection 8 in print job 1 gets IstGedruckt -1, so the count is
            // 1.
            Run(new EtikettenDruckUpdateIstGedruckt(), man, out _, out _, "_ConnId=8", "_DruckjobId=1");
            Assert.Equal(1, EtiDatabase.Count(man, "SELECT COUNT(*) FROM abaDruckEtiketten WHERE IstGedruckt = -1"));
            // Connection 7 in the same job adds two more labels, and the count of 3 shows the
            // earlier marking stays in place.
            Run(new EtikettenDruckUpdateIstGedruckt(), man, out var cancel, out _, "_ConnId=7", "_DruckjobId=1");
            Assert.False(cancel);
            Assert.Equal(3, EtiDatabase.Count(man, "SELECT COUNT(*) FROM abaDruckEtiketten WHERE IstGedruckt = -1"));
        }

        // ETI-21
        [Fact]
        public void PreferencesWrittenForAFormAreReadBackAsTheirOwnVariables()
        {
            var man = EtiDatabase.Open("eti-seed.sql");
            // Schreiben stores the printer preference under the form name Etikettendruck.
            Run(new GetSetPreferences(), man, out var cancel, out _, "_Method=Schreiben", "_FormName=Etikettendruck", "_PreferenceDrucker=Zebra-02");
            Assert.False(cancel);
            // Lesen returns the stored value twice: in its own variable _PreferenceDrucker and in
            // _Drucker.
            var p = Run(new GetSetPreferences(), man, out cancel, out _, "_Method=Lesen", "_FormName=Etikettendruck", "_PreferenceDrucker=");
            Assert.Equal("Zebra-02", Value(p, "_PreferenceDrucker"));
            Assert.Equal("Zebra-02", Value(p, "_Drucker"));
            // A different form name reads back an empty printer, so preferences are kept per form.
            Assert.Equal("", Value(Run(new GetSetPreferences(), man, out _, out _, "_Method=Lesen", "_FormName=Andere", "_PreferenceDrucker="), "_Drucker"));
        }

        // ETI-16
        [Fact]
        public void NutritionPrintFlagsComeFromTheStoredValueAndAnUnknownIdCancels()
        {
            var man = EtiDatabase.Open("eti-seed.sql", "eti-naehrwerte.sql");
            // The incoming flags are the opposite of the expected ones, so the TRUE, FALSE, TRUE
            // result can only come from the record stored under ID 5.
            var p = Run(new MacroProcessArtikelstammNaehrwerte(), man, out var cancel, out _, "_Methode=ArtikelstammNaehrwertGetDruckKennzeichen", "_ID=5",
                "_IstFettSchrift=FALSE", "_IstKursivSchrift=TRUE", "_IstDruck=FALSE");
            Assert.False(cancel);
            Assert.Equal(new[] { "TRUE", "FALSE", "TRUE" }, new[] { Value(p, "_IstFettSchrift"), Value(p, "_IstKursivSchrift"), Value(p, "_IstDruck") });

            // No record has ID 6, so the macro cancels and its message names the missing ID.
            Run(new MacroProcessArtikelstammNaehrwerte(), man, out cancel, out var message, "_Methode=ArtikelstammNaehrwertGetDruckKennzeichen", "_ID=6",
                "_IstFettSchrift=FALSE", "_IstKursivSchrift=FALSE", "_IstDruck=FALSE");
            Assert.True(cancel);
            Assert.Contains("6 existiert nicht", message);
        }

        // ETI-15
        [Fact]
        public void NewEanIsTheNextFreeOneAndAnEanOfAnotherArticleIsRefused()
        {
            var man = EtiDatabase.Open("eti-seed.sql");
            // Automatic assignment for E-200 with an empty EAN and a range that is not full. The
            // expected number is 401234567891 plus check digit 8: the digits weighted 1,3,1,3… sum
            // to 92, and (10 − 92 mod 10) mod 10 = 8.
            var p = Run(new MacroProcessArtikelstammEAN(), man, out var cancel, out _, "_Methode=ArtikelstammEANAutovergabe", "_Artikelnummer=E-200",
                "_AuspraegungId=0", "_EANNummer=", "_EANNummerArtStamm=", "_EANNummernkreisIsFull=FALSE");
            Assert.False(cancel);
            Assert.Equal("4012345678918", Value(p, "_EANNummer"));

            // 4012345678901 is already assigned to E-100, so the check for E-200 cancels and the
            // message names E-100.
            Run(new MacroProcessArtikelstammEAN(), man, out cancel, out var message, "_Methode=ArtikelstammEANCheckExistingEANNummer", "_Artikelnummer=E-200",
                "_AuspraegungId=0", "_EANNummer=4012345678901");
            Assert.True(cancel);
            Assert.Contains("E-100", message);
        }

        // ETI-17
        [Fact]
        public void DefaultLabelCountsAreAddedForTheArticlesAndOverwrittenOnlyWhereAsked()
        {
            var man = EtiDatabase.Open("eti-seed.sql", "eti-gruppen.sql");
            // Builds the eleven form parameters for articles E-100 to E-999 with no group bounds.
            // Only master data is on, plus the sales area when vk is true.
            string[] Args(int anzahl, bool ueberschreiben, bool vk) => new[] { "ArtikelnummerVon=E-100", "ArtikelnummerBis=E-999", "ArtikelgruppeVon=", "ArtikelgruppeBis=",
                "Anzahl=" + anzahl, "WerteUeberschreiben=" + ueberschreiben, "Stammdaten=TRUE", "Einkaufsbereich=FALSE", "Verkaufsbereich=" + vk, "Fertigungsbereich=FALSE", "StandardAnzahl=FALSE" };
            // Count 3 without overwrite, with sales on. Two rows get Faktor 3 and FaktorVK 3, and
            // FaktorEK stays NULL because purchasing was off.
            Run(new MacroProcessGrundlagenAnzahlEtiketten(), man, out var cancel, out _, Args(3, false, true));
            Assert.False(cancel);
            Assert.Equal(2, EtiDatabase.Count(man, "SELECT COUNT(*) FROM abaArtikelEtikettenBerichtDrucker WHERE Faktor = 3 AND FaktorVK = 3 AND FaktorEK IS NULL"));

            // Count 5 with overwrite, with sales off. Faktor becomes 5 on both rows while FaktorVK
            // keeps 3, so overwriting only touches the areas switched on.
            Run(new MacroProcessGrundlagenAnzahlEtiketten(), man, out cancel, out _, Args(5, true, false));
            Assert.Equal(2, EtiDatabase.Count(man, "SELECT COUNT(*) FROM abaArtikelEtikettenBerichtDrucker WHERE Faktor = 5 AND FaktorVK = 3"));
        }

        // ETI-17: the basic settings read the label flags of the document and movement types (ErpSchema.sql) and
        // write them back.
        [Fact]
        public void BasicSettingsReadAndWriteTheLabelFlagsOfDocumentAndMovementTypes()
        {
            var man = EtiDatabase.Open("eti-seed.sql", "eti-grundlagen.sql");
            // The manager works on the company object directly, not through a macro call.
            var manager = new belnetor.Sage100.Wawi.Etikettierung.RealTimeData.GrundlagenManager(man);
            var item = manager.GetItem();
            // Each purchase document type is flattened to
            // "Kennzeichen:MitEtikettierung:MitEtikettierungRFID:MitPostetikett" and sorted, so
            // the order of the read does not matter. Here -1 stands for set and 0 for not set.
            Assert.Equal(new[] { "EBE:0:0:0", "EWE:-1:-1:0" }, item.BelegartenEK.Select(b => b.Kennzeichen + ":" + b.MitEtikettierung + ":" + b.MitEtikettierungRFID + ":" + b.MitPostetikett).OrderBy(x => x).ToArray());
            var vls = item.BelegartenVK.Single();
            Assert.Equal("VLS:-1:0:-1", vls.Kennzeichen + ":" + vls.MitEtikettierung + ":" + vls.MitEtikettierungRFID + ":" + vls.MitPostetikett);
            Assert.Equal(new[] { "ZU:-1", "ZX:0" }, item.Lagerbewegungsarten.Select(l => l.Bewegungsart + ":" + l.MitEtikettierungRFID).OrderBy(x => x).ToArray());

            vls.MitEtikettierungRFID = -1;
            // Update writes the changed RFID flag back to column USER_MitEtikettierungRFID of
            // ELBELORVKBelegarten.
            manager.Update(item);
            Assert.Equal(1, EtiDatabase.Count(man, "SELECT COUNT(*) FROM ELBELORVKBelegarten WHERE Kennzeichen = 'VLS' AND USER_MitEtikettierungRFID = -1"));
        }

        // ETI-18: the report and printer of each label mode of a user, read and written back.
        [Fact]
        public void UserReportsAndPrintersPerModeAreReadAndWritten()
        {
            var man = EtiDatabase.Open("eti-seed.sql");
            var manager = new belnetor.Sage100.Wawi.Etikettierung.RealTimeData.DruckerBerichtZuordnungManager(man);
            // Reads the report and printer assignments of user sa, one pair per label mode.
            var item = manager.GetItem("sa");
            Assert.Equal("Artikeletikett/Zebra-01", item.MenuBericht + "/" + item.MenuDrucker);
            item.EkBericht = "WE-Etikett";
            item.EkDrucker = "Zebra-EK";
            manager.Update(item);
            // Reading again after writing the purchase pair shows the new values. The menu pair is
            // unchanged, so writing one mode does not clear the others.
            item = manager.GetItem("sa");
            Assert.Equal("WE-Etikett/Zebra-EK", item.EkBericht + "/" + item.EkDrucker);
            Assert.Equal("Artikeletikett/Zebra-01", item.MenuBericht + "/" + item.MenuDrucker);
        }

        // ETI-14: the default label count is set on the assets in the range whose group exists; their labels print
        [Fact]
        public void AssetLabelsGoToTheReportEngineWithReportPrinterAndCount()
        {
            var dir = EtiDatabase.NewOutputFolder();
            var man = EtiDatabase.Open("eti-seed.sql");
            // Assets A-1 to A-9 with no group bounds, count 2 and no overwrite. Two assets end up
            // with USER_Etikett 2.
            Run(new MacroProcessGrundlagenAnzahlEtikettenAnlagen(), man, out var cancel, out var message, "AnlageVon=A-1", "AnlageBis=A-9",
                "GruppeVon=", "GruppeBis=", "Anzahl=2", "WerteUeberschreiben=0");
            Assert.False(cancel, message);
            Assert.Equal(2, EtiDatabase.Count(man, "SELECT COUNT(*) FROM ELBELORAnlagen WHERE USER_Etikett = 2"));
            // the macro class is internal: made as the host makes it, by its name
            var macro = (MacroProcessBase)System.Activator.CreateInstance(typeof(GetUserReportPrinter).Assembly.GetType(typeof(GetUserReportPrinter).Namespace + ".EtikettenDruckAnlagen"), true);
            Run(macro, man, out cancel, out _, "AnlageVon=A-1", "AnlageBis=A-9", "GruppeVon=", "GruppeBis=", "Anzahl=2",
                "Bericht=Anlagenetikett", "Drucker=Zebra-01", "Vorschau=FALSE");
            Assert.False(cancel);
            // Assert.Single fails unless exactly one file is in the print folder, so the run
            // produced one print job.
            var print = System.IO.File.ReadAllText(Assert.Single(System.IO.Directory.GetFiles(System.IO.Path.Combine(dir, "print"))));
            Assert.Contains("Report: Anlagenetikett", print);
            Assert.Contains("Printer: Zebra-01", print);
            Assert.Contains("rpAnlageVon = A-1", print);
            Assert.Contains("rpAnlageBis = A-9", print);
            Assert.Contains("Copies: 2", print);
        }
    }
}
