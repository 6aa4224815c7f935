using System;
using System.Linq;
using System.Threading;
using belnetor.GeplanteAufgaben.Extensibility;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Wawi.Belegsteuerung.GARRITIX;
using belnetor.Sage100.Wawi.Belegsteuerung.RealTimeData.AppLibraryCalls;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.OfficeLine.Wawi.Services;
using Renlarex.OfficeLine.Wawi.Tools;
using Xunit;
using L = Renlarex.OfficeLine.Shared.Customizing.GarritixDefinitionManager.GarritixListId;

namespace WawiBelege.Tests
{
    public class BelegsteuerungJobTests
    {
        private static readonly string[] Plugins = { "belnetor.Sage100.Wawi.Belegsteuerung.GARRITIX.dll" };

        private static Beleg Load(Mandant man, Erfassungsart art, int belId)
        {
            var beleg = new Beleg(man, art);
            Assert.True(beleg.Load(belId));
            return beleg;
        }

        // BST-01: the delivery note made from the order confirmation (USD, delivery 2026-12-24) takes delivery date and
        // currency from it when it is taken over; the save writes them.
        [Fact]
        public void BelegNachUebernehmen_CarriesDeliveryDateAndCurrency()
        {
            var file = WawiBelegeDatabase.NewFile("belegsteuerung.sql");
            Assert.Equal(0, WawiBelegeDatabase.Run(file, Plugins, "garritix", "Beleg_nach_Übernehmen+VKBelegSave", "BelID=2"));
            using (var man = WawiBelegeDatabase.Open(file))
            {
                var row = man.MainDevice.QueryFirstOrDefault<dynamic>("select WKz, Liefertermin from ELBELORVKBelege where Mandant = 1 and BelID = 2");
                Assert.Equal("USD", (string)row.WKz);
                Assert.Equal(new DateTime(2026, 12, 24), Convert.ToDateTime(row.Liefertermin));
            }
        }

        // BST-01 rules: with the delivery-date switch of the document type off only the currency is carried; the
        // delivery-note event carries surcharges only (switched off here), so date and currency stay.
        [Fact]
        public void Uebernahme_FollowsTheDocumentTypeSwitches()
        {
            using (var man = WawiBelegeDatabase.Open(WawiBelegeDatabase.NewFile("belegsteuerung.sql")))
            {
                var handler = new GarritixHandler();
                var lieferschein = Load(man, Erfassungsart.Verkauf, 2);
                Assert.True(handler.Entry(new GarritixContextBelegProxyAfterTransform(lieferschein, 1, Load(man, Erfassungsart.Verkauf, 1))));
                Assert.Equal("EUR", lieferschein.Wkz);

                man.MainDevice.Execute("update ELBELORVKBelegarten set USER_UebernahmeLieferterminAusVorbeleg = 0 where Kennzeichen = 'VVL'");
                var ohneTermin = Load(man, Erfassungsart.Verkauf, 2);
                var vorher = ohneTermin.Liefertermin;
                Assert.True(handler.Entry(new Renlarex.OfficeLine.Wawi.BelegProxyEngine.GarritixContextBelegProxyAfterTransformVorgang(man, L.Beleg_nach_Übernehmen, ohneTermin)));
                Assert.Equal("USD", ohneTermin.Wkz);
                Assert.Equal(vorher, ohneTermin.Liefertermin);
            }
        }

        // BST-02: recalculating the purchase order's head position of an accessory group adds its automatic accessory
        // (K-1, one carton per started 12 pieces: 4 at the manual price 0.40); the check and save write it.
        [Fact]
        public void Zubehoer_AddsAutomaticAccessory()
        {
            using (var man = WawiBelegeDatabase.Open(WawiBelegeDatabase.NewFile("belegsteuerung.sql")))
            {
                var handler = new GarritixHandler();
                var bestellung = Load(man, Erfassungsart.Einkauf, 1);
                bestellung.Positionen[0].VKZubehoerKennung = ZubehoerKennung.Gruppe;
                Assert.True(handler.Entry(new GarritixContextBelegPosition(man, L.Vorgang_Position_Neuberechnen, bestellung.Positionen[0])));
                var zubehoer = bestellung.Positionen.Single(p => p.Artikelnummer == "K-1");
                Assert.Equal(4m, zubehoer.Menge);
                Assert.Equal(0.40m, zubehoer.Einzelpreis);

                // a second recalculation of the same position adds nothing more
                Assert.True(handler.Entry(new GarritixContextBelegPosition(man, L.Vorgang_Position_Neuberechnen, bestellung.Positionen[0])));
                Assert.Single(bestellung.Positionen, p => p.Artikelnummer == "K-1");

                Assert.True(handler.Entry(new GarritixContextBelegBeforeSave(man, L.Beleg_Prüfen, bestellung)));
                Assert.True(bestellung.Save());
                Assert.Equal(4m, man.MainDevice.QueryFirstOrDefault<decimal>("select Menge from ELBELOREKBelegePositionen where Mandant = 1 and BelID = 1 and Artikelnummer = 'K-1'"));
            }
        }

        // BST-03: a trade kit on the order confirmation: the form step lists the kit's elements of the selected position
        // with their quantities (as JSON for the form), the document step removes the elements the form did not keep; a
        // position the entry did not mark is left alone.
        [Fact]
        public void Handelsstueckliste_FormThenDocument()
        {
            using (var man = WawiBelegeDatabase.Open(WawiBelegeDatabase.NewFile("belegsteuerung.sql")))
            {
                var handler = new GarritixHandler();
                var auftrag = Load(man, Erfassungsart.Verkauf, 1);
                auftrag.Positionen[0].Stuecklistentyp = Stuecklistentyp.Handel;
                auftrag.Positionen[0].InitializeStuecklistenelement("K-1", 0, 3);
                auftrag.Positionen[1].Bag.ShortValues["IsSelected"] = -1;

                Assert.True(handler.Entry(new Renlarex.OfficeLine.Wawi.BelegProxyEngine.GarritixContextBelegProxyServiceCall(man, L.Beleg_Service_Call, auftrag, "belnetorBelegPositionStuecklistePrepareForm")));
                var json = auftrag.Positionen[1].GARRITIXProperties.StringValues["abaErwBelegStrgHSLElementeJson"];
                Assert.Contains("\"Artikelnummer\":\"K-1\"", json);
                Assert.Contains("\"PosArtikelnummer\":\"A-100\"", json);
                Assert.Contains("\"MengeFaktor\":2.0,\"MengeBasis\":20.0", json);
                Assert.False(auftrag.Positionen[0].GARRITIXProperties.ExistParameter("abaErwBelegStrgHSLElementeJson"));

                Assert.True(handler.Entry(new Renlarex.OfficeLine.Wawi.BelegProxyEngine.GarritixContextBelegProxyServiceCall(man, L.Beleg_Service_Call, auftrag, "belnetorBelegPositionStuecklistePrepareBeleg")));
                Assert.Equal("K-1", auftrag.Positionen[1].StuecklisteDeleted.Single().Artikelnummer);
                Assert.Empty(auftrag.Positionen[0].StuecklisteDeleted);
            }
        }

        // BST-04: on the FiBu hand-over of an invoice the posting date is moved to the end of its month (mode 4
        // 'Monatsende'); without the mode the hand-over keeps the document date.
        [Fact]
        public void PelriroUebergabe_PostsAtMonthEnd()
        {
            using (var man = WawiBelegeDatabase.Open(WawiBelegeDatabase.NewFile("belegsteuerung.sql")))
            {
                var handler = new GarritixHandler();
                var beleg = Load(man, Erfassungsart.Verkauf, 2);
                var rechnung = new Renlarex.OfficeLine.Pelriro.Buchungsautomat.Rechnung { BuchungsDatum = beleg.Belegdatum, Periode = beleg.Periode };
                Assert.True(handler.Entry(new GarritixContextBeforePelriroUebergabe(man, L.PelriroUebergabeVk, beleg, rechnung)));
                Assert.Equal(new DateTime(2026, 12, 31), rechnung.BuchungsDatum);

                man.MainDevice.Execute("delete from ELBELORMandanten where Eigenschaft = 250207301");
                var ohne = new Renlarex.OfficeLine.Pelriro.Buchungsautomat.Rechnung { BuchungsDatum = beleg.Belegdatum, Periode = beleg.Periode };
                Assert.True(handler.Entry(new GarritixContextBeforePelriroUebergabe(man, L.PelriroUebergabeVk, beleg, ohne)));
                Assert.Equal(new DateTime(2026, 12, 10), ohne.BuchungsDatum);
            }
        }

        // BST-05: the licence of app 73: the check answers (029's LicValid as written), the licence read behind the edit is
        // refused by the licence library.
        [Fact]
        public void Licence_CheckAnswersEditRefused()
        {
            using (var man = WawiBelegeDatabase.Open(WawiBelegeDatabase.NewFile("belegsteuerung.sql")))
            {
                Assert.Equal(string.Empty, new AppLibraryCallSecurity().Run(man, "SecurityLicenseIsValid"));
                Assert.Equal(string.Empty, new AppLibraryCallSecurity().Run(man, "SecurityLicenseEdit"));
                var errors = new ApplicationStateInfo();
                belnetor.Sage100.Integration.Security.GetLicense(man, 73, "Erweiterte Belegsteuerung", 1, false, false, true, errors);
                Assert.NotEqual(0, errors.Count);
            }
        }

        // TASK-20: the scheduled task makes one document per Referenz of the view: AUTO-1 an order confirmation with two
        // lines (24 + 6), AUTO-2 an offer; an unknown view ends the task with an error.
        [Fact]
        public void BelegCreator_OneDocumentPerReferenz()
        {
            using (var man = WawiBelegeDatabase.Open(WawiBelegeDatabase.NewFile("belegcreator.sql")))
            {
                var catalog = new TaskHandlerCatalog();
                catalog.Add(typeof(belnetor.Sage100.Belegsteuerung.GeplanteAufgaben.BelegCreator).Assembly);
                catalog.Run("BelegCreator", "TableView:=abavwBelegCreatorTest;Erfassungsart:=4000", man, man.Id, man.MainDevice.ConnectionAdoNet.RealConnection, CancellationToken.None, null);
                var belege = man.MainDevice.Query<dynamic>("select BelID, Belegkennzeichen, A0Empfaenger from ELBELORVKBelege where Mandant = 1 order by Belegkennzeichen desc").ToList();
                Assert.Equal(new[] { "VVB", "VVA" }, belege.Select(b => (string)b.Belegkennzeichen).ToArray());
                Assert.All(belege, b => Assert.Equal("D100", (string)b.A0Empfaenger));
                Assert.Equal(new[] { 24m, 6m }, man.MainDevice.Query<decimal>("select Menge from ELBELORVKBelegePositionen where Mandant = 1 and BelID = @id order by BelPosID", new { id = (int)belege[0].BelID }).ToArray());
                Assert.ThrowsAny<Exception>(() => catalog.Run("BelegCreator", "TableView:=abavwGibtEsNicht;Erfassungsart:=4000", man, man.Id, man.MainDevice.ConnectionAdoNet.RealConnection, CancellationToken.None, null));
            }
        }
    }
}
