using System;
using System.Collections.Generic;
using System.Linq;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Pps;
using belnetor.Shared;
using belnetor.Shared.Data;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Pps.RueckmeldungEngine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Shared.Customizing;
using Xunit;

namespace Pps.Tests
{
    public class PpsJobTests
    {
        private static readonly string[] Seeds = { "vpps10.sql", "pps-seed.sql" };
        private static string[] Plugins => new[] { "--plugin", typeof(belnetor.Sage100.Integration.Tools).Assembly.Location, "--plugin", typeof(FaBelegManager).Assembly.Location };

        private static ArtikelItem Artikel(Mandant man, string nr) => ArtikelData.Get(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), man.Id, nr, false);

        // CORE-37: a production order for P-100 is created from its released bill of resources (variant 1) and saved.
        [Fact]
        public void FertigungsAuftrag_CreateSave()
        {
            var db = TestHost.NewFile(Seeds);
            var output = TestHost.Run(db, Plugins.Concat(new[] { "invoke", "belnetor.Sage100.Integration.Pps.FertigungsAuftragProvider.Create", "P-100", "0", "1", "false",
                "--then", "belnetor.Sage100.Integration.Pps.FertigungsAuftragProvider.Save", "$1", "true", "true", "false", "true" }).ToArray());
            Assert.Contains("Save = True", output);
            Assert.Equal(1, TestHost.Scalar<int>(db, "select count(*) from ELBELORPpsFaBelege where BelID <> 1001 and Artikelnummer = 'P-100' and Variante = '1' and Zeichnungsnummer = 'Z-100'"));
            using (var man = TestHost.Open(db))
            {
                Assert.False(FertigungsAuftragProvider.AuftragBeendet(man, 1001));
                Assert.Equal("P-100", new FaBelegManager().GetFaBeleg(man, 1001).Artikelnummer);
            }
        }

        // CORE-38: a material withdrawal of 4 x M-200 from bin 1 for order 1001 is created and posted.
        [Fact]
        public void Rueckmeldung_MaterialPosted()
        {
            var db = TestHost.NewFile(Seeds);
            using (var man = TestHost.Open(db))
            {
                var artikel = Artikel(man, "M-200");
                var rm = RueckmeldungProvider.CreateRueckmeldung(man, 1001, 2, artikel, artikel.Varianten.First(), new MengePositionItem { Artikelnummer = "M-200", LagerPlatzId = 1, MengeBasis = 4 });
                Assert.Equal(2001, rm.BelegPositionsHandle);
                RueckmeldungProvider.SaveRueckmeldungen(man, new List<Rueckmeldung> { rm });
                Assert.Equal(4m, RueckmeldungProvider.GetGemeldeteMenge(man, 1001, 2001, 2, new int[0]));
                Assert.Equal(96m, man.MainDevice.QueryFirstOrDefault<decimal>("select Bestand from ELBELORLagerplatzbestaende where BestandsID = 1001"));
            }
        }

        // CORE-39: the total completion of 10 pieces reports the work step and the order's quantity in one batch.
        [Fact]
        public void GesamtRueckmeldung_Execute()
        {
            var db = TestHost.NewFile(Seeds);
            var output = TestHost.Run(db, Plugins.Concat(new[] { "invoke", "belnetor.Sage100.Integration.Pps.FaBelegManager.new",
                "--then", "$1.PrepareGesamtRueckmeldung", "1001", "10", "false", "false", "--then", "$2.Execute" }).ToArray());
            Assert.Contains("IstMenge=10", output);
            Assert.Equal(10m, TestHost.Scalar<decimal>(db, "select sum(Menge) from ELBELORPpsRueckmeldungen where BelID = 1001 and BelPosID = 2002"));
        }

        // CORE-39: with completion booked as finished goods, the finished-goods record books the order's open quantity
        // (10 to make, none made yet), not the 3 reported.
        [Fact]
        public void GesamtRueckmeldung_FertigmeldungOffeneMenge()
        {
            using (var man = TestHost.Open(TestHost.NewFile(Seeds)))
            {
                var gesamtFm = new GesamtFm(man);
                gesamtFm.Config.MaterialZugangArt = Rueckmeldung.MaterialZugangArten.Lagerfertig;
                gesamtFm.Config.MaterialZeitBuchungsArt = GesamtRueckmeldung.MaterialZeitBuchungsArten.Fertigmeldung;
                gesamtFm.Prepare(new FaBelegManager().GetFaBeleg(man, 1001), 3);
                Assert.Equal(10m, gesamtFm.Rueckmeldungen.Where(r => r.RueckmeldungTyp == 6).Sum(r => r.Menge));
            }
        }

        // CORE-39 with sub-assemblies: order 1001 with sub-assembly 1002 (own production) and 1003 (another production
        // type, which reports nothing): each record is collected once.
        [Fact]
        public void GesamtRueckmeldung_UnterbaugruppenEinmal()
        {
            using (var man = TestHost.Open(TestHost.NewFile(Seeds)))
            {
                man.MainDevice.Execute("update ELBELORPpsFaBelege set StrukturID = 5 where BelID in (1001, 1002)");
                man.MainDevice.Execute("insert into ELBELORPpsFaBelege (BelID, Mandant, StrukturID, Belegjahr, Belegnummer, Artikelnummer, Bezeichnung1, Matchcode, Sollmenge, Fertigungmenge, Istmenge, " +
                    "Sollstarttermin, Sollendtermin, IstBegonnen, IstBeendet, AuspraegungID, PlatzID, Fertigungsart, Aktiv, IstEingelastet, Projekt) " +
                    "values (1003, 1, 5, 2026, 1003, 'P-100', 'Produkt', 'PRODUKT', 5, 5, 0, '2026-12-18', '2026-12-22', 0, 0, 0, 2, 'FF', -1, 0, '')");
                var gesamtFm = new GesamtFm(man) { MitUnterbaugruppenFertigmelden = true };
                gesamtFm.Config.PpsRueckmeldungenUnterbaugruppen = GesamtFmConfig.PpsUnterbaugruppenFertigmeldung.ElbelorParameter;
                gesamtFm.Prepare(new FaBelegManager().GetFaBeleg(man, 1001, true), 10);
                Assert.Contains(gesamtFm.Rueckmeldungen, r => r.BelegHandle == 1002);
                Assert.Equal(gesamtFm.Rueckmeldungen.Count, gesamtFm.Rueckmeldungen.Distinct().Count());
            }
        }

        // CORE-40: the released resource variant of an article, its resource positions, and the order positions by work step.
        [Fact]
        public void Ressourcen_Lookups()
        {
            using (var man = TestHost.Open(TestHost.NewFile(Seeds)))
            {
                Assert.Equal("1", PpsRessourcenProvider.GetPpsRessourcenKopfVariante1(man, "P-100", 0));
                Assert.Equal(new[] { 1, 2 }, PpsRessourcenProvider.GetRessourcen(man, "P-100", 0, "1").Select(r => r.Position).OrderBy(p => p).ToArray());
                Assert.Equal(2002, PpsDataFunctions.GetBelegPositionsHandleAG(man, 1001, "MONT"));
            }
        }

        // 082: a new resource list variant 2 of P-100 takes its head from the article and its position from the bill of
        // materials (3 x M-200).
        [Fact]
        public void Ressourcenliste_AusStueckliste()
        {
            using (var man = TestHost.Open(TestHost.NewFile(Seeds)))
            {
                man.MainDevice.Execute("insert into ELBELORArtikelStueckliste (Mandant, Stueckliste, Element, AuspraegungID, Menge, Sortierung) values (1, 'P-100', 'M-200', 0, 3, 1)");
                belnetor.Sage100.Wawi.Pps.Data.RessourcenlistenData.InsertRessourcenkopf(man, "P-100", 0, 2);
                belnetor.Sage100.Wawi.Pps.Data.RessourcenlistenData.InsertRessourcenposition(man, "P-100", 0, 2);
                var position = PpsRessourcenProvider.GetRessourcen(man, "P-100", 0, "2").Single();
                Assert.Equal("M-200", position.Ressourcenummer);
                Assert.Equal(3m, position.Menge);
            }
        }

        // CORE-41: on a feedback update its user fields (the program's, class abaPpsRueckmeldung: capture type, batch id, and
        // the stored readjustment flag) are stored under the feedback's id; on deletion they go too.
        [Fact]
        public void RueckmeldungUserFields_UpdateDelete()
        {
            var db = TestHost.NewFile(Seeds);
            GarritixDefinitionManager.Register(new GarritixHandler());
            try
            {
                using (var man = TestHost.Open(db))
                {
                    var rm = RueckmeldungProvider.CreateRueckmeldung(man, 1001, 1);
                    rm.RueckmeldungsHandle = 77;
                    // the readjustment flag, as 015's material usage writes it to the stored row (VMDE-08)
                    man.MainDevice.Execute("insert into abaPpsRueckmeldungenUserFields (Mandant, RueckmeldungID, BatchID, USER_Nachstellung) values (1, 77, @b, -1)", new { b = rm.BatchHandle });
                    // the row of another batch of the same feedback is kept on the update
                    man.MainDevice.Execute("insert into abaPpsRueckmeldungenUserFields (Mandant, RueckmeldungID, BatchID, USER_Nachstellung) values (1, 77, @b, 0)", new { b = rm.BatchHandle + 1 });
                    rm.SetErfassungsTyp(man, RmErfassungsTyp.Retrograd);
                    rm.SetBatchId(man, 9);
                    var bag = new ParameterBag();
                    bag.ObjectValues["Rueckmeldung"] = rm;
                    Assert.True(man.ExecuteGARRITIX(GarritixDefinitionManager.GarritixListId.PPS_RUECKMELDUNG_UPDATE, new GarritixContextParameterBag(bag)));
                    Assert.Equal("2|9|-1", man.MainDevice.QueryFirstOrDefault<string>("select USER_ErfassungsTyp || '|' || USER_BatchId || '|' || USER_Nachstellung from abaPpsRueckmeldungenUserFields where RueckmeldungID = 77 and BatchID = @b", new { b = rm.BatchHandle }));
                    Assert.Equal(1, man.MainDevice.QueryFirstOrDefault<int>("select count(*) from abaPpsRueckmeldungenUserFields where RueckmeldungID = 77 and BatchID = @b", new { b = rm.BatchHandle + 1 }));
                    Assert.True(man.ExecuteGARRITIX(GarritixDefinitionManager.GarritixListId.PPS_RUECKMELDUNG_LOESCHEN, new GarritixContextParameterBag(bag)));
                    Assert.Equal(0, man.MainDevice.QueryFirstOrDefault<int>("select count(*) from abaPpsRueckmeldungenUserFields where RueckmeldungID = 77 and BatchID = @b", new { b = rm.BatchHandle }));
                }
            }
            finally { GarritixDefinitionManager.Clear(); }
        }
    
        // 034 rules: feedback codes map to their types (AR and MA are both material, read back as MA), an unknown code is
        // refused; a material withdrawal of quantity 0 gives no feedback, one of a stock-kept article without a bin is refused.
        [Fact]
        public void Rueckmeldung_Rules()
        {
            Assert.Equal(2, PpsKonstanten.RueckmeldungsTypFromKennzeichen("ar"));
            Assert.Equal("MA", PpsKonstanten.RueckmeldungsKennzeichenFromTyp(2));
            Assert.Throws<ArgumentOutOfRangeException>(() => PpsKonstanten.RueckmeldungsTypFromKennzeichen("XX"));
            using (var man = TestHost.Open(TestHost.NewFile(Seeds)))
            {
                var artikel = Artikel(man, "M-200");
                Assert.Null(RueckmeldungProvider.CreateRueckmeldung(man, 1001, 2, artikel, artikel.Varianten.First(), new MengePositionItem { LagerPlatzId = 1, MengeBasis = 0 }));
                Assert.Throws<InvalidOperationException>(() => RueckmeldungProvider.CreateRueckmeldung(man, 1001, 2, artikel, artikel.Varianten.First(), new MengePositionItem { MengeBasis = 1 }));
            }
        }

        // PPS-04: splitting order 1001 without "book at once" takes it out of capacity planning and leaves it unbooked.
        [Fact]
        public void SplittenFa_OhneSofortEinlasten_BleibtNichtEingelastet()
        {
            var db = TestHost.NewFile(Seeds);
            using (var man = TestHost.Open(db))
            {
                man.MainDevice.Execute("UPDATE ELBELORPpsFaBelege SET IstEingelastet = -1 WHERE Mandant = 1 AND BelID = 1001");
                new belnetor.Sage100.Wawi.Pps.BusinessLogic.FertigungsauftragManager().SplittenFa(man, 0, 0,
                    new List<Renlarex.OfficeLine.Pps.Fertigungsauftrag.Beleg> { FertigungsAuftragProvider.Get(man, 1001) }, false, new DateTime(2026, 12, 19), 5, false);
            }
            Assert.Equal(0, TestHost.Scalar<int>(db, "select IstEingelastet from ELBELORPpsFaBelege where BelID = 1001"));
        }
    }
}
