using System;
using System.Linq;
using belnetor.Disposition;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Wawi.Disposition;
using Dapper;
using Renlarex.OfficeLine.Shared;
using Xunit;

namespace Disposition.Tests
{
    public class DispositionJobTests
    {
        private static ParameterBag StapelBag(string stapel, bool gebinde, bool mindest)
        {
            var bag = new ParameterBag();
            bag.StringValues["Dispostapel"] = stapel;
            bag.ObjectValues["Termin"] = new DateTime(2027, 1, 14);
            bag.ShortValues["GebindeFaktor"] = (short)(gebinde ? -1 : 0);
            bag.ShortValues["MindestBestellMenge"] = (short)(mindest ? -1 : 0);
            return bag;
        }

        // DISPO-03: the user's changed planning row becomes a line of a new planning stack (quantity in purchase units,
        // pack size, supplier price), the row is reset and the run's result is written.
        [Fact]
        public void DispoStapelBuildEngine_CreatesStackLine()
        {
            using (var man = DispoDatabase.Open())
            {
                var engine = new DispoStapelBuildEngine();
                engine.Init(man, 1, new DateTime(2027, 1, 13), 2027);
                engine.Prepare(StapelBag("", true, true));
                engine.Execute();

                Assert.True(engine.Errors.IsEmpty(), string.Join("; ", engine.Errors.Select(e => e.ToString())));
                var conn = man.MainDevice.RealConnection();
                var stapel = conn.QuerySingle<string>("select Stapelkennung from ELBELORDispoStapel where Mandant = 1");
                // ordered in the week of 2027-01-14 (not day-exact): its Monday
                Assert.Equal(new DateTime(2027, 1, 11), conn.QuerySingle<DateTime>("select Bestelltermin from ELBELORDispoStapel where Mandant = 1"));
                var pos = conn.QuerySingle("select Lieferant, Menge, MengeBasis, Einzelpreis, Gesamtpreis, MengeEKEinheit from ELBELORDispoStapelPositionen where Mandant = 1 and Stapelkennung = @stapel", new { stapel });
                Assert.Equal("L-100", (string)pos.Lieferant);
                Assert.Equal("Sack", (string)pos.MengeEKEinheit);
                Assert.Equal(6m, Convert.ToDecimal(pos.Menge));        // 130 kg = 5.2 sacks, up to whole packs of 2
                Assert.Equal(150m, Convert.ToDecimal(pos.MengeBasis));
                Assert.Equal(75m, Convert.ToDecimal(pos.Gesamtpreis));
                Assert.Equal(0m, conn.QuerySingle<decimal>("select Disponieren from abaDisArtikelStatistikBenutzer where Mandant = 1"));
                var result = conn.QuerySingle("select DispoTyp, HauptId, SessionId from abaDisDisponierenResult where Mandant = 1");
                Assert.Equal((long)DisponierenResultTyp.Dispostapel, (long)result.DispoTyp);
                Assert.Equal(stapel, (string)result.HauptId);
                Assert.Equal(1L, (long)result.SessionId);
            }
        }
    
        // DISPO-01: the planning engine's stock (003 DisBestandManager on the company's articles and settings): usable
        // stock per article and location = stock - blocked + open framework quantity - safety stock.
        [Fact]
        public void DisBestandManager_UsableStock()
        {
            using (var man = DispoDatabase.Open())
            {
                var conn = man.MainDevice.RealConnection();
                var config = new MandantConfig();
                var manager = new DisBestandManager(config);
                manager.Init(conn, null, man.Id, DisArtikelData.Get(conn, null, man.Id));
                var mehl = manager.Bestaende["d-100:0:ohne"];
                var loaded = manager.BestaendeLoaded["d-100:0:ohne"];
                Assert.Equal(175m, loaded.BestandBasis);
                Assert.Equal(125m, mehl.BestandBasis);                 // 175 - 50 safety stock
                Assert.Equal(0m, mehl.SicherheitsMenge.GetValueOrDefault());
                Assert.Equal(3, mehl.Chargen.Count);                   // M-01, M-02 and the open framework quantity
                Assert.Equal(40m, manager.Bestaende["d-200:0:ohne"].BestandBasis);

                // a reset after init restores that usable stock, not the stock as loaded
                typeof(DisBestandManager).GetMethod("ResetBestand", System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.NonPublic).Invoke(manager, null);
                mehl = manager.Bestaende["d-100:0:ohne"];
                Assert.Equal(125m, mehl.BestandBasis);
                Assert.Equal(0m, mehl.SicherheitsMenge.GetValueOrDefault());
                Assert.Equal(3, mehl.Chargen.Count);
            }
        }

        // DISPO-01: the planning engine (003 AutoDispoManager) makes the loaf's orders from its plan and spreads the
        // stock over them: the earliest order takes the 40 loaves in stock, the later one none.
        [Fact]
        public void AutoDispoManager_SpreadsStockOverOrders()
        {
            using (var man = DispoDatabase.Open())
            {
                var conn = man.MainDevice.RealConnection();
                var manager = new AutoDispoManager(new MandantConfig());
                manager.PrepareAuftrageParallel(conn, null, man.Id, DisArtikelData.Get(conn, null, man.Id));
                var brot = manager.ResultAuftraege.Where(a => a.Artikelnummer == "D-200").OrderBy(a => a.Sollendetermin).ToList();
                Assert.Equal(new[] { 40m, 0m }, brot.Select(a => a.MengeFromBestand.GetValueOrDefault()).ToArray());
            }
        }

        // DISPO-01: the loaf's stock (40) and its receipt of 100 on 15 Jan are handed out once over two passes of the
        // stock distribution (003 DisBestandManager.DistributeBestand, as AutoDispoManager runs it level by level): the
        // first pass takes all 140 up to 26 Jan; a later pass for 12 Jan and 26 Jan finds nothing left.
        [Fact]
        public void DisBestandManager_ReceiptCountedOnceOverPasses()
        {
            using (var man = DispoDatabase.Open())
            {
                var conn = man.MainDevice.RealConnection();
                conn.Execute("insert into ELBELORDispoArtikel (Mandant, Artikelnummer, AuspraegungID, BelPosID, Type, Liefertermin, Menge) values (1, 'D-200', 0, 9001, 80, '2027-01-15', 100)");
                var manager = new DisBestandManager(new MandantConfig());
                manager.Init(conn, null, man.Id, DisArtikelData.Get(conn, null, man.Id));
                var distribute = typeof(DisBestandManager).GetMethod("DistributeBestand", System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.NonPublic);
                Func<DateTime, AutoDispoItem> auftrag = ende => new AutoDispoItem
                {
                    Mandant = 1, Artikelnummer = "D-200", AuspraegungID = 0, Standort = "ohne", Sollmenge = 500,
                    Sollstarttermin = ende.AddDays(-2), Sollendetermin = ende, Planungszyklus = 7
                };
                var erster = new[] { auftrag(new DateTime(2027, 1, 19)) };
                var zweiter = new[] { auftrag(new DateTime(2027, 1, 5)), auftrag(new DateTime(2027, 1, 19)) };
                foreach (var lauf in new[] { erster, zweiter })
                    distribute.Invoke(manager, new object[] { new AutoDispoItemCollection(), lauf.ToList(), new RessSwitchManager(), false, false });
                Assert.Equal(140m, erster.Concat(zweiter).Sum(a => a.MengeFromBestand.GetValueOrDefault()));
            }
        }
    
        // DISPO-03 rules: the stack engine needs its parameters; a failure while writing is reported (error 25020) and
        // rolls the lines and the planning rows back.
        [Fact]
        public void DispoStapelBuildEngine_ParametersAndRollback()
        {
            using (var man = DispoDatabase.Open())
            {
                var engine = new DispoStapelBuildEngine();
                engine.Init(man, 1, new DateTime(2027, 1, 13), 2027);
                var bag = StapelBag("", false, false);
                bag.RemoveParameter("Termin");
                Assert.Equal("Termin", Assert.Throws<ArgumentException>(() => engine.Prepare(bag)).Message);

                var conn = man.MainDevice.RealConnection();
                conn.Execute("drop table abaDisDisponierenResult");
                engine.Prepare(StapelBag("S-1", false, false));
                engine.Execute();
                Assert.Equal(25020, engine.Errors.Errors.Single().Number);
                Assert.Equal(0, conn.QuerySingle<int>("select count(*) from ELBELORDispoStapelPositionen"));
                Assert.Equal(130m, conn.QuerySingle<decimal>("select Disponieren from abaDisArtikelStatistikBenutzer where Mandant = 1"));
            }
        }
    
        // DISPO-02: the user's changed planning row becomes a purchase order to its supplier (052 BestellungBuildEngine).
        [Fact]
        public void BestellungBuildEngine_CreatesPurchaseOrder()
        {
            using (var man = DispoDatabase.Open())
            {
                var engine = new BestellungBuildEngine();
                engine.Init(man, 1, new DateTime(2027, 1, 13), 2027);
                var bag = new ParameterBag();
                bag.StringValues["Belegkennzeichen"] = "EBB";
                bag.StringValues["Formular"] = "Bestellung";
                engine.Prepare(bag);
                engine.Execute();

                Assert.True(engine.Errors.IsEmpty(), string.Join("; ", engine.Errors.Select(e => e.Description)));
                var conn = man.MainDevice.RealConnection();
                var beleg = conn.QuerySingle("select BelID, Belegkennzeichen, A0Empfaenger from KHKEKBelege where Mandant = 1");
                Assert.Equal("EBB", (string)beleg.Belegkennzeichen);
                Assert.Equal("L-100", (string)beleg.A0Empfaenger);
                var pos = conn.QuerySingle("select Artikelnummer, MengeBasis, Liefertermin from KHKEKBelegePositionen where Mandant = 1 and BelID = @BelID", new { BelID = (long)beleg.BelID });
                Assert.Equal("D-100", (string)pos.Artikelnummer);
                Assert.Equal(130m, Convert.ToDecimal(pos.MengeBasis));
                var result = conn.QuerySingle("select DispoTyp, HauptId from abaDisDisponierenResult where Mandant = 1");
                Assert.Equal((long)DisponierenResultTyp.Bestellung, (long)result.DispoTyp);
                Assert.Equal(beleg.BelID.ToString(), (string)result.HauptId);
                Assert.Equal(0m, conn.QuerySingle<decimal>("select Disponieren from abaDisArtikelStatistikBenutzer where Mandant = 1"));
            }
        }
    
        // DISPO-16: the planning licence is read through the licence library (190), which refuses every licence here:
        // GetLicense gives no full version and reports the refusal; a licence id of no planning app is not supported.
        [Fact]
        public void SecurityHelper_LicenceRefused()
        {
            using (var man = DispoDatabase.Open())
            {
                var errors = new ApplicationStateInfo();
                var licence = belnetor.Sage100.Wawi.Disposition.Helpers.SecurityHelper.GetLicense(man,
                    DispoKonstanten.Security.SecurityApps.ErweiterteBestelldisposition, true, errors);
                Assert.False(licence != null && licence.bIstVollversion);
                Assert.True(errors.NumberOfErrors > 0);
                Assert.Throws<NotSupportedException>(() => belnetor.Sage100.Wawi.Disposition.Helpers.SecurityHelper.LicenseValid(man,
                    DispoKonstanten.Security.SecurityApps.Unknown, true, new ApplicationStateInfo()));
            }
        }

        // DISPO-07: a sales plan of two articles: each target month takes the same month of the year before of its own
        // article times the growth factor (052 AbsatzplanManager).
        [Fact]
        public void AbsatzplanManager_GrowthPerArticle()
        {
            using (var man = DispoDatabase.Open053())
            {
                var conn = man.MainDevice.RealConnection();
                conn.Execute(@"insert into ELBELORArtikelplanungPositionen (Mandant, PlanPosID, PlanID, Artikelnummer, AuspraegungID, Datum, MengeBasis0, MengeBasis1)
                               values (1, 7105, 71, 'D-300', 0, '2026-01-05', 1000, 0), (1, 7106, 71, 'D-300', 0, '2026-02-02', 900, 0),
                                      (1, 7107, 71, 'D-300', 0, '2027-01-04', 10, 0), (1, 7108, 71, 'D-300', 0, '2027-02-01', 20, 0)");
                new belnetor.Sage100.Wawi.Disposition.BusinessLogic.AbsatzplanManager(man).CalculateAbsatzplan(71, "P-BROT", 1.1m, new DateTime(2027, 1, 1));
                var mengen = conn.Query<decimal>("select MengeBasis0 from ELBELORArtikelplanungPositionen where PlanID = 71 order by PlanPosID").ToArray();
                Assert.Equal(new[] { 200m, 180m, 220m, 198m, 1000m, 900m, 1100m, 990m }, mengen);
            }
        }
    }
}
