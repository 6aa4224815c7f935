using System;
using System.IO;
using System.Linq;
using belnetor.Sage100.Integration.Reservierung.Data;
using Dapper;
using RenlarexHost;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Wawi.Tools;
using Xunit;
using Res = belnetor.Sage100.Integration.Reservierung.Items;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace Reservierungen.Tests
{
    public class ReservierungenTests
    {
        private static readonly Lazy<string> Template = new Lazy<string>(() =>
        {
            var file = Path.Combine(Path.GetTempPath(), "res-template-" + Guid.NewGuid().ToString("N") + ".db");
            HostSession.CreateDatabase(file, 1, HostSession.DefaultUser);
            HostSession.Seed(file, new[] { Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", "res-seed.sql") });
            return file;
        });

        // 042's document events run on the order confirmation BelID 1 of the Telrirel seed with two reservations of its position
        private static readonly Lazy<string> GxTemplate = new Lazy<string>(() =>
        {
            var file = Path.Combine(Path.GetTempPath(), "resgx-template-" + Guid.NewGuid().ToString("N") + ".db");
            HostSession.CreateDatabase(file, 1, HostSession.DefaultUser);
            HostSession.Seed(file, new[] { "telrirel-seed.sql", "res-gx-seed.sql" }.Select(f => Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", f)).ToArray());
            return file;
        });

        private static string NewGxDatabase()
        {
            var file = Path.Combine(Path.GetTempPath(), "resgx-" + Guid.NewGuid().ToString("N") + ".db");
            File.Copy(GxTemplate.Value, file);
            return file;
        }

        private static int RunGarritix(string db, StringWriter output, params string[] args)
        {
            var plugin = typeof(belnetor.Sage100.Reservierungen.GARRITIX.GarritixHandler).Assembly.Location;
            var stdout = Console.Out;
            Console.SetOut(output);
            try { return Program.Main(new[] { "--db", db, "--plugin", plugin, "garritix" }.Concat(args).ToArray()); }
            finally { Console.SetOut(stdout); }
        }

        private static string NewDatabase()
        {
            var file = Path.Combine(Path.GetTempPath(), "res-" + Guid.NewGuid().ToString("N") + ".db");
            File.Copy(Template.Value, file);
            return file;
        }

        private static int Run(string db, params string[] args)
        {
            var plugin = typeof(belnetor.Sage100.Reservierungen.RealTimeData.AppLibraryCallSecurity).Assembly.Location;
            return Program.Main(new[] { "--db", db, "--plugin", plugin }.Concat(args).ToArray());
        }

        // RES-01: the open reservations of an article and batch, whatever the kind (sales order 3, production order 80).
        [Fact]
        public void GetList_ArticleAndBatch()
        {
            using (var man = HostSession.Open(NewDatabase()))
            {
                var list = ReservierungData.GetList(man, "A-100", 0, "CH-1");
                Assert.Equal(new[] { 1, 3 }, list.Select(r => r.ReservierungsId).OrderBy(i => i).ToArray());
                Assert.Equal(DispositionsTyp.Kundenauftrag, list.Single(r => r.ReservierungsId == 1).Type);
            }
        }

        // RES-01: ending a sales order's reservations removes them and, with the change log on (250209330), logs each as
        // changed and deleted; the production order's reservation stays.
        [Fact]
        public void ReservierungenBeenden_DeletesAndLogs()
        {
            using (var man = HostSession.Open(NewDatabase()))
            {
                Assert.Equal(2, ReservierungData.ReservierungenBeenden(man, DispositionsTyp.Kundenauftrag, 4711));
                Assert.Equal(new[] { 3 }, man.MainDevice.RealConnection.Query<int>("SELECT ReservierungsID FROM abaReservierungen").ToArray());
                Assert.Equal(4, man.MainDevice.RealConnection.QueryFirst<int>("SELECT COUNT(*) FROM abaReservierungenProtokoll WHERE BelID = 4711"));
                Assert.Equal(0, ReservierungData.ReservierungenBeenden(man, DispositionsTyp.Kundenauftrag, 4711));
            }
        }

        // RES-06: a delivery note made from an order that already holds reservations of the same effect reserves nothing
        // again (0); on its own it takes its document type's effect (-1).
        [Fact]
        public void MacroGetReservierungWirkung_ReferenceHoldsReservations()
        {
            var db = NewDatabase();
            var output = new StringWriter();
            var stdout = Console.Out;
            Console.SetOut(output);
            try
            {
                Assert.Equal(0, Run(db, "macro", "MacroGetReservierungWirkung", "_Erfassungsart=4000", "_BelegKennzeichen=VLS", "_HandleReferenzbeleg=4711"));
                Assert.Equal(0, Run(db, "macro", "MacroGetReservierungWirkung", "_Erfassungsart=4000", "_BelegKennzeichen=VLS", "_HandleReferenzbeleg=0"));
            }
            finally { Console.SetOut(stdout); }
            var results = output.ToString().Split('\n').Where(l => l.Contains("_ReservierungWirkung =")).Select(l => l.Trim()).ToArray();
            Assert.Equal(new[] { "_ReservierungWirkung = 0", "_ReservierungWirkung = -1" }, results);
        }

        // RES-06: document types that reserve per customer, per article or per both ask the customer's and the article's
        // user fields through the host runner.
        [Fact]
        public void MacroGetBelegartReservierungModus_PerCustomerAndArticle()
        {
            var db = NewDatabase();
            HostSession.Seed(db, new[] { "res-modus-seed.sql" }.Select(f => Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", f)).ToArray());
            var output = new StringWriter();
            var stdout = Console.Out;
            Console.SetOut(output);
            try
            {
                foreach (var (art, kto, artikel) in new[] { ("VKU", "K-RES", "L-OHNE"), ("VKU", "K-OHNE", "L-RES"), ("VAR", "K-OHNE", "L-RES"), ("VAR", "K-RES", "L-OHNE"), ("VAK", "K-RES", "L-RES"), ("VAK", "K-OHNE", "L-RES") })
                    Assert.Equal(0, Run(db, "macro", "MacroGetBelegartReservierungModus", "_Erfassungsart=4000", "_BelegKennzeichen=" + art, "_Konto=" + kto, "_Artikelnummer=" + artikel));
            }
            finally { Console.SetOut(stdout); }
            var results = output.ToString().Split('\n').Where(l => l.Contains("_MitReservierung =")).Select(l => l.Trim().Substring("_MitReservierung = ".Length)).ToArray();
            Assert.Equal(new[] { "True", "False", "True", "False", "True", "False" }, results);
        }

        // RES-06: a call with only the article (the account may be left out) answers by the article's flag, and the
        // entry mode is answered with only the entry type given; neither call is cancelled.
        [Fact]
        public void MacrosGetBelegartReservierung_PartialParameters()
        {
            var db = NewDatabase();
            HostSession.Seed(db, new[] { "res-modus-seed.sql" }.Select(f => Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", f)).ToArray());
            var output = new StringWriter();
            var stdout = Console.Out;
            Console.SetOut(output);
            try
            {
                Assert.Equal(0, Run(db, "macro", "MacroGetBelegartReservierungModus", "_Erfassungsart=4000", "_BelegKennzeichen=VAR", "_Artikelnummer=L-RES"));
                Assert.Equal(0, Run(db, "macro", "MacroGetBelegartReservierungErfassungModus", "_Erfassungsart=4000"));
            }
            finally { Console.SetOut(stdout); }
            var text = output.ToString();
            Assert.Contains("_MitReservierung = True", text);
            Assert.Contains("_ReservierungErfassungModus = 0", text);
        }

        // RES-07: the macro deletes one reservation through the host runner; a second call finds none.
        [Fact]
        public void MacroReservierungLoeschen_DeletesOnce()
        {
            var db = NewDatabase();
            Assert.Equal(0, Run(db, "macro", "MacroReservierungLoeschen", "_ReservierungsID=2"));
            using (var man = HostSession.Open(db))
                Assert.Equal(new[] { 1, 3 }, man.MainDevice.RealConnection.Query<int>("SELECT ReservierungsID FROM abaReservierungen ORDER BY 1").ToArray());
        }

        // RES-03: the sales document loaded (host id 57) hands each position its reservations; after the save (63, 64) they
        // are written back with status user and, with the change log on, one log row each.
        [Fact]
        public void VkBelegLoadSave_WritesReservationsAndLog()
        {
            var db = NewGxDatabase();
            Assert.Equal(0, RunGarritix(db, new StringWriter(), "57+63+64", "BelID=1"));
            using (var man = HostSession.Open(db))
            {
                Assert.Equal(new[] { "sa", "sa" }, man.MainDevice.RealConnection.Query<string>("SELECT StatusBenutzer FROM abaReservierungen ORDER BY ReservierungsID").ToArray());
                Assert.Equal(new[] { "CH-1", "CH-2" }, man.MainDevice.RealConnection.Query<string>("SELECT Charge FROM abaReservierungenProtokoll WHERE BelPosID = 101 ORDER BY ID").ToArray());
            }
        }

        // RES-01: the reservations a sales document was loaded with stay as loaded when the line's working reservations are
        // edited (CH-1 6 -> 2).
        [Fact]
        public void VkBelegLoad_LoadedReservationsKeptWhenEdited()
        {
            using (var man = HostSession.Open(NewGxDatabase()))
            {
                var beleg = new Renlarex.OfficeLine.Wawi.BelegEngine.Beleg(man, Erfassungsart.Verkauf);
                Assert.True(beleg.Load(1));
                ReservierungDataAbf.Load(man, beleg);
                var pos = beleg.Positionen.First(p => p.Artikelnummer == "A-100");
                ReservierungDataAbf.GetAbf(man, pos).First(r => r.Charge == "CH-1").MengeLager = 2;
                Assert.Equal(6m, belnetor.Sage100.Integration.Reservierung.Helper.ReservierungsFunctions.GetReservierungenAbf(pos, true).First(r => r.Charge == "CH-1").MengeLager);
            }
        }

        // RES-01: keying a document whose variable bill of materials holds a variable part of two parts leaves each inner
        // part's reservation with its own part id, so the part finds it again.
        [Fact]
        public void UpdateKeys_VariableStuecklisteInVariablerStueckliste()
        {
            using (var man = HostSession.Open(NewDatabase()))
            {
                var beleg = new Renlarex.OfficeLine.Wawi.BelegEngine.Beleg(man, Erfassungsart.Verkauf);
                var pos = beleg.Positionen.Add(new Renlarex.OfficeLine.Wawi.BelegEngine.BelegPosition(beleg) { Handle = 9001, Stuecklistentyp = Stuecklistentyp.VariableStueckliste, MengeBasis = 2 });
                var aussen = new Renlarex.OfficeLine.Wawi.BelegEngine.BelegStueckliste { Parent = pos, Handle = 9101, Stuecklistentyp = Stuecklistentyp.VariableStueckliste, MengeBasis = 2, Stuecklisten = new Renlarex.OfficeLine.Wawi.BelegEngine.BelegStuecklisteCollection() };
                pos.Stueckliste.Add(aussen);
                foreach (var handle in new[] { 9201, 9202 })
                {
                    var innen = new Renlarex.OfficeLine.Wawi.BelegEngine.BelegStueckliste { Parent = pos, Handle = handle, MengeBasis = 1 };
                    aussen.Stuecklisten.Add(innen);
                    ReservierungDataAbf.SetAbf(man, innen, new Res.ReservierungenList { new Res.Reservierung { Artikelnummer = "A-100", MengeLager = 1 } });
                }
                ReservierungDataAbf.UpdateKeys(man, beleg);
                Assert.Equal(new int?[] { 9201, 9202 }, aussen.Stuecklisten.Select(s => ReservierungDataAbf.GetAbf(man, s).Single().BelPosStId).ToArray());
            }
        }

        // RES-02: an unsaved reservation of 3 on a stock-reducing line is counted in the document total and taken off the
        // used figure again for the line's own row (used 2 in the database), whatever the reserved figure (0).
        [Fact]
        public void SynchWithExistingReservierung_UnsavedReducingReservation()
        {
            var info = new Res.ReservierungInfo { Charge = "CH-1", ReservationUsed = 2 };
            var res = new Res.Reservierung { Artikelnummer = "A-100", Charge = "CH-1", MengeLager = 3 };
            typeof(ReservierungInfoData).GetMethod("SynchWithExistingReservierung", System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Static)
                .Invoke(null, new object[] { belnetor.Sage100.Integration.Reservierung.Const.Enums.ReservierungWirkung.Bestandsreduzierung, new Res.ReservierungenInfoList { info },
                    new Res.ReservierungenList { res }, new Res.ReservierungenList(), new System.Collections.Generic.List<Res.Reservierung> { res }, new System.Collections.Generic.List<Res.Reservierung>() });
            Assert.Equal(2m, info.ReservationUsed);
        }

        // RES-04: the document proxy loaded (host id 167) gives every position its reservations and their info list.
        [Fact]
        public void ProxyVerkaufsBelegLoad_FillsInfoList()
        {
            var output = new StringWriter();
            Assert.Equal(0, RunGarritix(NewGxDatabase(), output, "167", "BelID=1"));
            var positions = output.ToString().Split('\n').Where(l => l.TrimStart().StartsWith("pos ")).ToArray();
            Assert.Equal(2, positions.Length);
            Assert.All(positions, l => Assert.Contains("[belnetorReservierungenInfoList=", l));
        }

        // RES-09: the reservation entry's service call on a line of a batch-managed article (obligation with stock, 3) lists
        // the batches the order reserved with their stock (CH-1 15, CH-2 9 on place 10) and, in automatic mode, reserves what
        // they still hold, earliest expiry first (CH-2 1, CH-1 3).
        [Fact]
        public void PrepareBeforeErfassung_ReservesFromTheReservedBatches()
        {
            var db = NewGxDatabase();
            using (var man = HostSession.Open(db))
            {
                var conn = man.MainDevice.RealConnection;
                conn.Execute("UPDATE ELBELORArtikel SET Chargenpflicht = 3 WHERE Mandant = 1 AND Artikelnummer = 'A-100'");
                conn.Execute("INSERT INTO ELBELORLagerorte (Lagerkennung, Mandant, Bezeichnung) SELECT 'HL', 1, 'Hauptlager' WHERE NOT EXISTS (SELECT 1 FROM ELBELORLagerorte WHERE Mandant = 1 AND Lagerkennung = 'HL')");
                conn.Execute("INSERT INTO ELBELORLagerplaetze (PlatzID, Mandant, Lagerkennung, Kurzbezeichnung, IstGesperrt) VALUES (10, 1, 'HL', 'HL-10', 0)");
                conn.Execute("INSERT INTO ELBELORChargen (Mandant, Artikel, AuspraegungId, Charge, Verfallsdatum) VALUES (1, 'A-100', 0, 'CH-1', '2027-03-31'), (1, 'A-100', 0, 'CH-2', '2027-02-28')");
                conn.Execute("INSERT INTO ELBELORLagerplatzbestaende (Mandant, BestandsID, PlatzID, Artikelnummer, AuspraegungID, Bestand) VALUES (1, 901, 10, 'A-100', 0, 24)");
                conn.Execute("INSERT INTO ELBELORLagerplatzbestaendeChargen (Mandant, BestandsID, Charge, Menge) VALUES (1, 901, 'CH-1', 15), (1, 901, 'CH-2', 9)");
            }
            var output = new StringWriter();
            // the handlers of earlier runs in this process would prepare the line once more
            Renlarex.OfficeLine.Shared.Customizing.GarritixDefinitionManager.Clear();
            Assert.Equal(0, RunGarritix(db, output, "187", "BelID=1", "Position=1", "ServiceCall=abaReservierungenPrepareBeforeErfassung"));
            Assert.Contains("[abaReservierungHinweisMengeReserviert=Menge ausgewählt: 4 / benötigt: 36 / offen: 32 ", output.ToString());
        }

        // RES-05: deleting production order 1001 (host id 112, its order context) ends its material reservation; the sales
        // order's reservation of the same article stays.
        [Fact]
        public void FaBelegDelete_EndsOnlyTheOrdersReservations()
        {
            var db = Path.Combine(Path.GetTempPath(), "resfa-" + Guid.NewGuid().ToString("N") + ".db");
            HostSession.CreateDatabase(db, 1, HostSession.DefaultUser);
            HostSession.Seed(db, new[] { "vpps10.sql", "res-fa-seed.sql" }.Select(f => Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", f)).ToArray());
            Assert.Equal(0, RunGarritix(db, new StringWriter(), "112", "FaBelID=1001"));
            using (var man = HostSession.Open(db))
                Assert.Equal(new[] { 4711 }, man.MainDevice.RealConnection.Query<int>("SELECT BelID FROM abaReservierungen").ToArray());
        }

        // RES-02: the reserved quantity per batch of a process line (VorPos 11, effect 1): CH-1 6, CH-2 4.
        [Fact]
        public void GetChargenMengeReservierung_PerBatch()
        {
            using (var man = HostSession.Open(NewGxDatabase()))
            {
                var list = belnetor.Sage100.Integration.Reservierung.Data.ReservierungInfoData.GetChargenMengeReservierung(man, "A-100", 0, 11, 1, new[] { "CH-1", "CH-2" });
                Assert.Equal(new[] { "CH-1:6", "CH-2:4" }, list.Select(c => c.Charge + ":" + c.Menge.ToString(System.Globalization.CultureInfo.InvariantCulture)).OrderBy(x => x).ToArray());
            }
        }

        // RES-02: the reservation info of order line 101 counts the open quantity of the batch-tracked purchase order due
        // before the line (48 ordered - 12 delivered) as future stock.
        [Fact]
        public void ReservierungInfoAbf_FutureStockFromPurchaseOrder()
        {
            var db = NewGxDatabase();
            HostSession.Seed(db, new[] { Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", "res-zukunft-seed.sql") });
            using (var man = HostSession.Open(db))
            {
                var beleg = new Renlarex.OfficeLine.Wawi.BelegEngine.Beleg(man, Erfassungsart.Verkauf);
                Assert.True(beleg.Load(1));
                var info = ReservierungInfoDataAbf.Get(man, beleg.Positionen.First(p => p.Artikelnummer == "A-100"));
                Assert.Equal(36m, info.Sum(i => i.Bestand));
            }
        }

        // RES-08: the sales entry's note on the quantity chosen (the article's running key after "::" is cut off).
        [Fact]
        public void MacroReservierungenInfoCalculateVK_Hinweis()
        {
            var output = new StringWriter();
            var stdout = Console.Out;
            Console.SetOut(output);
            try
            {
                Assert.Equal(0, Run(NewGxDatabase(), "macro", "MacroReservierungenInfoCalculateVK", "_Artikelnummer=A-100::1", "_Menge=10", "_SumMengeReserviert=6", "_MengeOffen=10", "_MyHinweis=", "_Mengenart=0"));
            }
            finally { Console.SetOut(stdout); }
            Assert.Contains("_MyHinweis = Menge ausgewählt: 6 / benötigt: 10 / offen: 4 / offen VorPos: 0", output.ToString());
        }

        // RES-10: the reservations licence (043 AppLibrary calls SecurityLicenseEdit, abaReservierungenLizenzpruefungVerkauf):
        // the licence library refuses it; the sales check (not silent) reports the refusal through a message box, which
        // without a display cannot be shown, so the call returns an error instead of success.
        [Fact]
        public void Lizenzpruefung_Refused()
        {
            var db = NewDatabase();
            using (var man = HostSession.Open(db))
            {
                var errors = new Renlarex.OfficeLine.Shared.ApplicationStateInfo();
                Assert.False(belnetor.Sage100.Reservierungen.BasicFunctions.Lizenzpruefung(man, null, true, errors));
                Assert.NotEqual(0, errors.Count);
                Environment.SetEnvironmentVariable("DISPLAY", null);
                Assert.NotEqual(string.Empty, new belnetor.Sage100.Reservierungen.RealTimeData.AppLibraryCallSecurity().Run(man, "abaReservierungenLizenzpruefungVerkauf"));
            }
        }

        // RES-05: a stock issue of an article whose whole stock is reserved (10 in stock, 6 + 4 reserved) is refused.
        [Fact]
        public void AllowLagerbuchung_FullyReservedStockRefused()
        {
            using (var man = HostSession.Open(NewGxDatabase()))
            {
                var artikel = belnetor.Shared.Data.ArtikelData.Get(man.MainDevice.RealConnection, man.MainDevice.RealTransaction, man.Id, "A-100", true);
                var buchung = new Renlarex.OfficeLine.Wawi.LagerEngine.LagerplatzBuchung(man, DateTime.Today, 2026) { Artikelnummer = "A-100", MengeBasis = 3, MengeLager = 3 };
                Assert.False(ReservierungInfoDataLager.AllowLagerbuchung(man, buchung, null, artikel, 0));
                Assert.Contains("Bestand ist reserviert!", buchung.Errors.GetDescriptionSummary());
            }
        }
    }
}
