using System;
using Dapper;
using System.Linq;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Wawi.ErwKundLiefPflege.GARRITIX;
using belnetor.Sage100.Wawi.ErwKundLiefPflege.RealTimeData.AppLibraryCalls;
using belnetor.Sage100.Wawi.ErwKundLiefPflege.RealTimeData.BusinessProcesses;
using belnetor.Sage100.Wawi.ErwKundLiefPflege.RealTimeData.Macros.ErfassungKtoArtikel;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.OfficeLine.Wawi.BelegProxyEngine;
using Renlarex.OfficeLine.Wawi.Tools;
using Renlarex.Shared.RealTimeData.Common;
using Xunit;
using L = Renlarex.OfficeLine.Shared.Customizing.GarritixDefinitionManager.GarritixListId;

namespace WawiStammdaten.Tests
{
    public class ErwKundLiefPflegeJobTests
    {
        private static readonly string[] Plugins = { "belnetor.Sage100.Integration.dll", "belnetor.Sage100.Wawi.ErwKundLiefPflege.GARRITIX.dll" };

        // EKL-01: customer D100 may not buy A-100 (mode 1): the check before the save vetoes the order confirmation and
        // records the rule (ID 1) for the first offending position; the purchase order, with no supplier rule, passes.
        [Fact]
        public void BelegVorDemSpeichern_BlockedArticleVetoesSave()
        {
            var file = WawiStammdatenDatabase.NewFile("ekl.sql");
            WawiStammdatenDatabase.Run(file, Plugins, "garritix", "BelegVorDemSpeichern", "BelID=1");
            WawiStammdatenDatabase.Run(file, Plugins, "garritix", "BelegVorDemSpeichern", "BelID=1", "Erfassungsart=EK");
            using (var man = WawiStammdatenDatabase.Open(file))
            {
                var rows = man.MainDevice.Query<(int Erfassungsart, string Positionsnummer, string KontoArtikelIdText)>(
                    "select Erfassungsart, Positionsnummer, KontoArtikelIdText from abaTmpBelegeKontoArtikel").ToList();
                Assert.Equal(new[] { (4000, "1", "1") }, rows);

                var handler = new GarritixHandler();
                var auftrag = new Beleg(man, Erfassungsart.Verkauf);
                auftrag.Load(1);
                var ctx = new GarritixContextBelegBeforeSave(man, L.BelegVorDemSpeichern, auftrag);
                Assert.False(handler.Entry(ctx));
                Assert.True(ctx.DoNotSave);
                Assert.Contains("A-100", auftrag.Errors.GetDescriptionSummary());
            }
        }

        // EKL-02: rule entry checks: an account outside the given account group is refused with the message, its own
        // group passes.
        [Fact]
        public void KontoArtikelValidateKonto_AccountGroup()
        {
            using (var man = WawiStammdatenDatabase.Open(WawiStammdatenDatabase.NewFile("ekl.sql")))
            {
                man.MainDevice.Execute("update ELBELORKontokorrent set Gruppe = 'EU' where Kto = 'D100'");
                string Check(string gruppe)
                {
                    new KontoArtikelValidateKonto().Run(man, new NamedParameters { new NamedParameter("KtoArt", "D"), new NamedParameter("Kto", "D100"), new NamedParameter("KtoGruppe", gruppe) }, out var cancel, out var meldung);
                    return cancel ? meldung : null;
                }
                Assert.Equal("Konto D100 nicht in Kontogruppe INLAND", Check("INLAND"));
                Assert.Null(Check("eu"));
            }
        }

        // EKL-03: the rule information of a capture lists the rules that apply to an account and article.
        [Fact]
        public void PositionKontoArtikelInfo_ListsRules()
        {
            var file = WawiStammdatenDatabase.NewFile("ekl.sql");
            var output = new System.IO.StringWriter();
            var stdout = System.Console.Out;
            System.Console.SetOut(output);
            try { Assert.Equal(0, WawiStammdatenDatabase.Run(file, new[] { "belnetor.Sage100.Integration.dll", "belnetor.Sage100.Wawi.ErwKundLiefPflege.RealTimeData.dll" }, "process", "PositionKontoArtikelInfo")); }
            finally { System.Console.SetOut(stdout); }
            Assert.Contains("process PositionKontoArtikelInfo: 1 row(s)", output.ToString());
            Assert.Contains("Kto=D100, KtoMatchcode=Kunde Berger", output.ToString());
        }

        // EKL-04: the automatic texts of a document take the account's text block (abaTextbausteineKto, footer) for
        // customer D100; the purchase order of supplier K200, who has none, stays without footer text.
        [Fact]
        public void AutomatischeTexte_AccountTextBlockInFooter()
        {
            using (var man = WawiStammdatenDatabase.Open(WawiStammdatenDatabase.NewFile("ekl.sql")))
            {
                var handler = new GarritixHandler();
                var auftrag = new Beleg(man, Erfassungsart.Verkauf);
                auftrag.Load(1);
                Assert.True(handler.Entry(new GarritixContextBeleg(man, L.BelegErfassungstexteAutomatischVonStammdatenHolen, auftrag)));
                Assert.Equal("Lieferung frei Haus an [A0Konto]", auftrag.Fusstext);
                var bestellung = new Beleg(man, Erfassungsart.Einkauf);
                bestellung.Load(1);
                Assert.True(handler.Entry(new GarritixContextBeleg(man, L.BelegErfassungstexteAutomatischVonStammdatenHolen, bestellung)));
                Assert.Equal(string.Empty, bestellung.Fusstext);
            }
        }

        // EKL-04: in invoice-recipient mode a sales document with its own invoice recipient D200 takes the text blocks of
        // D200's group (G2), not of the ordering customer D100's group.
        [Fact]
        public void TextbausteineKonto_RecipientModeUsesRecipientGroup()
        {
            using (var man = WawiStammdatenDatabase.Open(WawiStammdatenDatabase.NewFile("ekl.sql")))
            {
                man.MainDevice.Execute("INSERT INTO ELBELORKontokorrent (Kto, KtoArt, Mandant, Matchcode, Adresse, IstGesperrt, Aktiv, Gruppe) VALUES ('D200', 'D', 1, 'Kunde Huber', 100, 0, -1, 'G2')");
                man.MainDevice.Execute("INSERT INTO ELBELORTextbausteine (Mandant, Textbaustein, Sprache, Klasse, [Text]) VALUES (1, 'GRUPPE2', 'D', 1, 'Text der Gruppe G2')");
                man.MainDevice.Execute("INSERT INTO abaTextbausteineKto (Mandant, Textbaustein, Kto, Belegkennzeichen, Gruppe, Art, Prio) VALUES (1, 'GRUPPE2', '*', '*', 'G2', 1, 2)");
                var auftrag = new Beleg(man, Erfassungsart.Verkauf);
                auftrag.Load(1);
                auftrag.SetAbweichendesRechnungsKonto("D200", false);
                using (var reader = belnetor.Sage100.Wawi.ErwKundLiefPflege.Data.TextbausteineData.OpenTextbausteineKontoReader(man, auftrag, "D",
                    belnetor.Sage100.Wawi.ErwKundLiefPflege.Konstanten.TextbausteineKundenModes.TextbausteineKundenModeRechnungsempfaenger,
                    belnetor.Sage100.Wawi.ErwKundLiefPflege.Konstanten.TextBausteinQuellen.Belnetor))
                {
                    Assert.True(reader.Read());
                    Assert.Equal("Text der Gruppe G2", reader.GetString("Text"));
                }
            }
        }

        // EKL-06: the service call sets the supplier's order unit on the selected purchase position: unit, reference
        // data, price and base quantity from abaArtikelLieferantMengeneinheiten; the same unit again, or one the supplier
        // does not have, leaves the position as it is.
        [Fact]
        public void ServiceCall_SetsSupplierOrderUnit()
        {
            using (var man = WawiStammdatenDatabase.Open(WawiStammdatenDatabase.NewFile("ekl.sql")))
            {
                var bestellung = new Beleg(man, Erfassungsart.Einkauf);
                bestellung.Load(1);
                var pos = bestellung.Positionen[0];
                pos.Bag.ShortValues["IsSelected"] = -1;
                void Call(string einheit)
                {
                    pos.GARRITIXProperties.StringValues["BelnetorArtikelLieferantMengeneinheit"] = einheit;
                    var ctx = new GarritixContextBelegProxyServiceCall(man, L.BelegProxyServiceCall, bestellung, "abaSetArtikelLieferantMengeneinheit");
                    new GarritixHandler().Entry(ctx);
                    Assert.Equal(0, ctx.Errors.Count);
                }
                Call("PAL");
                Assert.Equal("Stk", pos.Mengeneinheit);
                Call("KAR");
                Assert.Equal(("KAR", 48m, 576m, 5.40m, "M-8-KAR", true), (pos.Mengeneinheit, pos.Menge, pos.MengeBasis, pos.Einzelpreis, pos.EKBestellnummer, pos.HatLieferantenzuordnung));
                Assert.Equal("1 KAR enthält 12 Stk", pos.UmrechnungstextBasisHandel);
                pos.Menge = 2;
                Call("kar");
                Assert.Equal(2m, pos.Menge);
            }
        }

        // EKL-08: the licence of app 42: the check answers true (029's LicValid as written), the edit is refused by the
        // licence library.
        [Fact]
        public void Licence_CheckAnswersEditRefused()
        {
            using (var man = WawiStammdatenDatabase.Open(WawiStammdatenDatabase.NewFile("ekl.sql")))
            {
                Assert.Equal(string.Empty, new AppLibraryCallSecurity().Run(man, "SecurityLicenseIsValid"));
                Assert.Equal(string.Empty, new AppLibraryCallSecurity().Run(man, "SecurityLicenseEdit"));
                var errors = new ApplicationStateInfo();
                belnetor.Sage100.Integration.Security.GetLicense(man, 42, "Erweiterte Kunden- und Lieferanten-Pflege", 3, false, false, true, errors);
                Assert.NotEqual(0, errors.Count);
            }
        }

        // EKL-05: the proof of arrival for customer D100 in December (macro GelangensbestaetigungMacro) lists invoice 8001
        // with its delivery note 6001, net of the credit note's 6 pieces; asked again for documents not yet printed, it
        // finds none: the macro is cancelled with that message and writes no second proof.
        [Fact]
        public void Gelangensbestaetigung_InvoiceNetOfCreditNote()
        {
            var file = WawiStammdatenDatabase.NewFile("ekl-05.sql");
            var rtd = new[] { "belnetor.Sage100.Integration.dll", "belnetor.Sage100.Wawi.ErwKundLiefPflege.RealTimeData.dll" };
            string[] Macro(int modus) => new[] { "macro", "GelangensbestaetigungMacro", "_Id=0", "_Kunde=D100", "_DatumVon=2026-12-01", "_DatumBis=2026-12-31", "_MitChargen=true", "_MitSeriennummern=false", "_Modus=" + modus };
            Assert.Equal(0, WawiStammdatenDatabase.Run(file, rtd, Macro(0)));
            using (var man = WawiStammdatenDatabase.Open(file))
            {
                var pos = man.MainDevice.RealConnection.QuerySingle("SELECT RechnungBelegnummer, LieferscheinBelegnummer, Menge, RechnungBetrag FROM abaGelangensbestaetigungPositionen");
                Assert.Equal(8001L, (long)pos.RechnungBelegnummer);
                Assert.Equal(6001L, (long)pos.LieferscheinBelegnummer);
                Assert.Equal(30m, Convert.ToDecimal(pos.Menge));
                Assert.Equal(15m, Convert.ToDecimal(pos.RechnungBetrag));
            }
            Assert.Equal(3, WawiStammdatenDatabase.Run(file, rtd, Macro(1)));
            using (var man = WawiStammdatenDatabase.Open(file))
                Assert.Equal(1, man.MainDevice.RealConnection.QueryFirst<int>("SELECT COUNT(*) FROM abaGelangensbestaetigung"));
        }
    }
}
