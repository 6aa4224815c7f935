using System.IO;
using System.Linq;
using belnetor.Sage100.Wawi.Etikettierung.RealTimeData.BusinessProcesses;
using belnetor.Sage100.Wawi.Etikettierung.RealTimeData.MacroProcesses;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.Shared.RealTimeData.Common;
using Xunit;

namespace Etikettierung.Tests
{
    /// <summary>The label screens' jobs of 063 (menu, document entry, stock, production, address, report rows) through the
    /// macro and business-process calls the host makes, on data/eti-seed.sql and data/eti-rtd.sql.</summary>
    public class EtikettierungScreenJobTests
    {
        private static Mandant Open() => EtiDatabase.Open("eti-seed.sql", "eti-rtd.sql");

        private static NamedParameters Run(MacroProcessBase macro, Mandant man, out bool cancel, out string message, params string[] nameValues)
        {
            var parameters = new NamedParameters();
            parameters.AddRange(nameValues.Select(nv => new NamedParameter(nv.Split('=')[0], nv.Substring(nv.IndexOf('=') + 1))));
            return macro.Run(man, parameters, out cancel, out message);
        }

        private static string Value(NamedParameters p, string name) => p.First(x => x.Name == name).Value;

        private static string[] Menu(string artikel, string bis) => new[] { "_Methode=ValidateForm", "ArtikelnummerVon=" + artikel, "ArtikelnummerBis=" + bis,
            "ArtikelgruppeVon=", "ArtikelgruppeBis=", "NurGrundartikel=true", "ChargeSerienNrDrucken=true", "_DruckCharge=false", "_DruckSerienNr=false",
            "_DruckVarianten=false", "_ChangedField=" };

        // ETI-09: the label menu for one article offers batch labels for the batch-required E-100, serial labels for E-200;
        // a range of articles cancels with all flags off.
        [Fact]
        public void Menu_ValidateForm_FlagsFromArticle()
        {
            var man = Open();
            var p = Run(new MacroProcessEtikettendruckMenu(), man, out var cancel, out var msg, Menu("E-100", "E-100"));
            Assert.False(cancel, msg);
            Assert.Equal(new[] { "TRUE", "FALSE" }, new[] { Value(p, "_DruckCharge"), Value(p, "_DruckSerienNr") });
            p = Run(new MacroProcessEtikettendruckMenu(), man, out cancel, out msg, Menu("E-200", "E-200"));
            Assert.Equal(new[] { "FALSE", "TRUE" }, new[] { Value(p, "_DruckCharge"), Value(p, "_DruckSerienNr") });
            p = Run(new MacroProcessEtikettendruckMenu(), man, out cancel, out msg, Menu("E-100", "E-200"));
            Assert.True(cancel);
            Assert.Equal("FALSE", Value(p, "_DruckCharge"));
        }

        // ETI-10: in document entry the delivery note VLS prints article and postal labels, the count may be changed and is
        // printed without asking (company settings); the postal label only for a customer who wants one.
        [Fact]
        public void Belegerfassung_Prepare_FromDocumentTypeAndAccount()
        {
            var man = Open();
            string[] Args(string konto) => new[] { "_Methode=BelegerfassungEtikettendruckPrepare", "_Erfassungsart=4000", "_Belegkennzeichen=VLS",
                "_AnzahlEtikettenAenderbar=0", "_OhneNachfrageDrucken=0", "_ArtikeletikettenDrucken=0", "_AdressetikettenDrucken=0", "_A0Konto=" + konto };
            var p = Run(new MacroProcessBelegerfassungEtikettendruck(), man, out var cancel, out var msg, Args("D-100"));
            Assert.False(cancel, msg);
            Assert.Equal(new[] { "TRUE", "TRUE", "TRUE", "TRUE" }, new[] { "_AnzahlEtikettenAenderbar", "_OhneNachfrageDrucken", "_ArtikeletikettenDrucken", "_AdressetikettenDrucken" }.Select(n => Value(p, n)).ToArray());
            p = Run(new MacroProcessBelegerfassungEtikettendruck(), man, out cancel, out msg, Args("D-200"));
            Assert.Equal("FALSE", Value(p, "_AdressetikettenDrucken"));
        }

        // ETI-11: stock labels open a session with the user's goods-receipt label and printer; storage-place labels: a
        // "to" place below the "from" place is raised to it, and two copies of the place label go to the report engine with the place range.
        [Fact]
        public void Lagerbestand_AndLagerplatzEtiketten()
        {
            var man = Open();
            var p = Run(new MacroProcessEtikettendruckLagerbestand(), man, out var cancel, out var msg, "_Methode=LagerbestandEtikettendruckInitialze", "_ConnId=0", "_Bericht=", "_Drucker=");
            Assert.False(cancel, msg);
            Assert.True(int.Parse(Value(p, "_ConnId")) > 0);
            Assert.Equal(new[] { "Wareneingangsetikett", "Zebra-04" }, new[] { Value(p, "_Bericht"), Value(p, "_Drucker") });

            p = Run(new MacroProcessLagerplatzEtikettendruck(), man, out cancel, out msg, "_Methode=LagerplatzEtikettendruckValidateLagerplatzVonBis", "_LagerplatzVon=5", "_LagerplatzBis=2");
            Assert.Equal("5", Value(p, "_LagerplatzBis"));

            var dir = EtiDatabase.NewOutputFolder();
            Run(new EtikettenDruckLagerplatz(), man, out cancel, out msg, "LagerVon=HL", "LagerBis=HL", "LagerplatzVon=1", "LagerplatzBis=2", "Anzahl=2",
                "Bericht=Lagerplatzetikett", "Drucker=Zebra-03", "Sortierung=true", "Vorschau=false");
            Assert.False(cancel, msg);
            var printed = File.ReadAllText(Directory.GetFiles(Path.Combine(dir, "print")).Single());
            Assert.Contains("Report: Lagerplatzetikett", printed);
            Assert.Contains("Copies: 2", printed);
            Assert.Contains("Printer: Zebra-03", printed);
            Assert.Contains("rpLagerplatzVon = 1", printed);
            Assert.Contains("rpLagerplatzBis = 2", printed);
        }

        // ETI-11 (stock menu): with all twelve parameters the business process fills the label run's stock rows of connection
        // 7 (30 pieces of E-100 on L1-01); asked for negative stock, none.
        [Fact]
        public void MenuLagerbestandDrucken_FillsStockRows()
        {
            var man = EtiDatabase.Open("eti-seed.sql", "eti-rtd.sql", "eti-lager.sql");
            NamedParameters Args(string bestand) => new NamedParameters { new NamedParameter("ConnId", "7"), new NamedParameter("ArtikelnummerVon", "E-100"),
                new NamedParameter("ArtikelnummerBis", "E-999"), new NamedParameter("Lagerbestand", bestand), new NamedParameter("ModeChargeSerienNr", "0"),
                new NamedParameter("AlleMarkieren", "0"), new NamedParameter("ArtikelgruppeVon", ""), new NamedParameter("ArtikelgruppeBis", ""),
                new NamedParameter("LagerVon", ""), new NamedParameter("LagerBis", ""), new NamedParameter("LagerplatzVon", ""), new NamedParameter("LagerplatzBis", "") };
            var result = new BusinessProcessMenuLagerbestandDrucken().Run(man, Args("1"), null, null, new System.Collections.Generic.Dictionary<string, string>());
            Assert.Null(result.ErrorMessage);
            Assert.Equal(30, EtiDatabase.Count(man, "SELECT Bestand FROM tabaEtikettierungLagerbestand WHERE ConnID = 7 AND Artikelnummer = 'E-100'"));
            new BusinessProcessMenuLagerbestandDrucken().Run(man, Args("-1"), null, null, new System.Collections.Generic.Dictionary<string, string>());
            Assert.Equal(0, EtiDatabase.Count(man, "SELECT COUNT(*) FROM tabaEtikettierungLagerbestand WHERE ConnID = 7"));
        }

        // ETI-12: production-order labels: without company settings the count is fixed, asked for, and only finished
        // articles are printed (print mode 0).
        [Fact]
        public void Fertigungsauftrag_Prepare_FromCompanySettings()
        {
            var p = Run(new MacroProcessFertigungsauftragEtikettendruck(), Open(), out var cancel, out var msg, "_Methode=FertigungsauftragEtikettendruckPrepare",
                "_AnzahlEtikettenAenderbar=TRUE", "_OhneNachfrageDrucken=TRUE", "_NurFertigartikelDrucken=");
            Assert.False(cancel, msg);
            Assert.Equal(new[] { "FALSE", "FALSE", "TRUE" }, new[] { "_AnzahlEtikettenAenderbar", "_OhneNachfrageDrucken", "_NurFertigartikelDrucken" }.Select(n => Value(p, n)).ToArray());
        }

        // ETI-13: address labels: a "from" address after the "to" address is refused (case-insensitive), equal bounds pass;
        [Fact]
        public void Adress_Validation_Range()
        {
            var man = Open();
            Run(new MacroProcessAdressEtikettendruck(), man, out var cancel, out var msg, "_Methode=Validation", "_Class=Adresse", "AdresseVon=D200", "AdresseBis=D100");
            Assert.True(cancel);
            Assert.Equal("Der Wert D200 der Eigenschaft Adresse ist nicht kleiner gleich dem Vergleichswert D100", msg);
            Run(new MacroProcessAdressEtikettendruck(), man, out cancel, out msg, "_Methode=Validation", "_Class=Adresse", "AdresseVon=d100", "AdresseBis=D100");
            Assert.False(cancel, msg);

            // the address rows of the label report get their formatted address, the postal one when asked for and complete,
            // each row twice (business process AdressEtikettDataSourcePrepare)
            var rows = new RowSet { Columns = { "Anrede", "Name1", "Name2", "LieferZusatz", "LieferStrasse", "LieferLand", "LieferPlz", "LieferOrt",
                                                "PostZusatz", "PostStrasse", "PostLand", "PostPlz", "PostOrt", "Anschrift" } };
            var row = new Row();
            foreach (var c in rows.Columns) row.Fill(c, "");
            row["Name1"] = "Kunde Post"; row["LieferStrasse"] = "Hafenweg 1"; row["LieferLand"] = "D"; row["LieferPlz"] = "20457"; row["LieferOrt"] = "Hamburg";
            row["PostStrasse"] = "Postfach 12"; row["PostLand"] = "D"; row["PostPlz"] = "20001"; row["PostOrt"] = "Hamburg";
            rows.Add(row);
            var labels = new AdressEtikettDataSourcePrepare().Run(man, new NamedParameters { new NamedParameter("rpAnzahl", "2"), new NamedParameter("rpAbweichendePostanschrift", "true") }, rows, null, null);
            Assert.Null(labels.ErrorMessage);
            Assert.Equal(2, labels.Count);
            Assert.Contains("Postfach 12", (string)labels[0]["Anschrift"]);
        }

        // ETI-20: the report's rows are repeated: by the parameter rpAnzahl for every row, or by each row's AnzahlEtiketten
        // (a row with 0 gets no label).
        [Fact]
        public void DataSourcePrepare_RepeatsRows()
        {
            var man = Open();
            RowSet Rows(params int[] counts)
            {
                var rs = new RowSet { Columns = { "Artikelnummer", "AnzahlEtiketten" } };
                foreach (var c in counts) { var r = new Row(); r.Fill("Artikelnummer", "E-" + c); r.Fill("AnzahlEtiketten", c); rs.Add(r); }
                return rs;
            }
            var byParameter = new EtikettenDruckDataSourcePrepareByParameter().Run(man, new NamedParameters { new NamedParameter("rpAnzahl", "2") }, Rows(1, 1), null, null);
            Assert.Null(byParameter.ErrorMessage);
            Assert.Equal(4, byParameter.Count);
            var byQuery = new EtikettenDruckDataSourcePrepareByQuery().Run(man, new NamedParameters(), Rows(3, 0), null, null);
            Assert.Equal(new[] { "E-3", "E-3", "E-3" }, byQuery.Select(r => (string)r["Artikelnummer"]).ToArray());
        }
    }
}
