using System.Linq;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Wawi.Steuerfaelle;
using belnetor.Sage100.Wawi.Steuerfaelle.RealTimeData;
using belnetor.Sage100.Wawi.Steuerfaelle.RealTimeData.Makros;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Shared.Customizing;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.OfficeLine.Wawi.PrintEngine;
using Renlarex.OfficeLine.Wawi.Tools;
using Renlarex.Shared.RealTimeData.Common;
using Xunit;
using L = Renlarex.OfficeLine.Shared.Customizing.GarritixDefinitionManager.GarritixListId;

namespace WawiStammdaten.Tests
{
    public class SteuerfaelleJobTests
    {
        private static readonly string[] Plugins = { "belnetor.Sage100.Wawi.Steuerfaelle.dll" };

        private static Beleg Auftrag(Mandant man)
        {
            var beleg = new Beleg(man, Erfassungsart.Verkauf);
            Assert.True(beleg.Load(1));
            return beleg;
        }

        // STF-01: the account set on the order confirmation: its tax case (warehouse LAGER-DE to Austria) gives the
        // document taxation 2 and its article positions tax code 2; the save writes them.
        [Fact]
        public void BelegSetKontoPost_SetsTaxationAndTaxCodes()
        {
            var file = WawiStammdatenDatabase.NewFile("steuerfaelle.sql");
            Assert.Equal(0, WawiStammdatenDatabase.Run(file, Plugins, "garritix", "BelegSetKontoPost+VKBelegSave", "BelID=1"));
            using (var man = WawiStammdatenDatabase.Open(file))
            {
                Assert.Equal(2, man.MainDevice.QueryFirstOrDefault<int>("select Besteuerung from ELBELORVKBelege where BelID = 1"));
                Assert.Equal(new[] { 2, 2 }, man.MainDevice.Query<int>("select Steuercode from ELBELORVKBelegePositionen where BelID = 1 order by BelPosID").ToArray());
            }
        }

        // STF-02: before the save the codes are set again; codes chosen on the form stay (marked as set by hand), and a
        // document without shipping origin keeps its codes.
        [Fact]
        public void BelegSpeichernVor_FormCodesAndMissingOriginKeepCodes()
        {
            using (var man = WawiStammdatenDatabase.Open(WawiStammdatenDatabase.NewFile("steuerfaelle.sql")))
            {
                var handler = new GarritixHandler();
                var beleg = Auftrag(man);
                Assert.True(handler.Entry(new GarritixContextBelegBeforeSave(man, L.BelegSpeichernVor, beleg)));
                Assert.All(beleg.Positionen, p => Assert.Equal(2, p.Steuercode));

                var vomFormular = Auftrag(man);
                vomFormular.UserProperties["USER_IstSteuercodeByOL"].Value = -1;
                Assert.True(handler.Entry(new GarritixContextBelegBeforeSave(man, L.BelegPruefenVor, vomFormular)));
                Assert.All(vomFormular.Positionen, p => { Assert.Equal(1, p.Steuercode); Assert.Equal(1, p.SteuercodeKennzeichen); });

                var ohneAbgangsort = Auftrag(man);
                ohneAbgangsort.UserProperties["USER_Abgangsort"].Value = null;
                Assert.True(handler.Entry(new GarritixContextBelegBeforeSave(man, L.BelegSpeichernVor, ohneAbgangsort)));
                Assert.All(ohneAbgangsort.Positionen, p => Assert.Equal(1, p.Steuercode));
                Assert.Equal(0, ohneAbgangsort.Besteuerung);
            }
        }

        // STF-03: the printed footer gets the tax-free text of the case once, though both print areas fire; a route whose
        // case has no text prints the footer as it is.
        [Fact]
        public void Belegdruck_TaxFreeTextOnceInFooter()
        {
            using (var man = WawiStammdatenDatabase.Open(WawiStammdatenDatabase.NewFile("steuerfaelle.sql")))
            {
                var handler = new GarritixHandler();
                var beleg = Auftrag(man);
                Assert.True(handler.Entry(new GarritixContextBelegdruck(man, L.BelegdruckPositionKopf, beleg, beleg.Positionen[0])));
                Assert.True(handler.Entry(new GarritixContextBelegdruck(man, L.BelegdruckSummenfooter, beleg, null)));
                Assert.Equal("Steuerfreie innergemeinschaftliche Lieferung", beleg.Fusstext);

                var inland = Auftrag(man);
                inland.A0Land = inland.A1Land = "D";
                Assert.True(handler.Entry(new GarritixContextBelegdruck(man, L.BelegdruckSummenfooter, inland, null)));
                Assert.Equal(string.Empty, inland.Fusstext);
            }
        }

        // STF-04: the entry macros: the invoice-recipient country is the recipient's (A2) when the recipient is another
        // account, else the customer's; a route without tax case is refused, a known one or an empty origin passes.
        [Fact]
        public void SteuercodeMacros_PrepareAndValidate()
        {
            using (var man = WawiStammdatenDatabase.Open(WawiStammdatenDatabase.NewFile("steuerfaelle.sql")))
            {
                NamedParameters Prepare(string rechnungsempfaenger) => new SteuerfaelleSteuercodePrepare().Run(man, new NamedParameters
                {
                    new NamedParameter("_erfassungsart", "4000"), new NamedParameter("_a0Land", "AT"), new NamedParameter("_a0Konto", "D100"),
                    new NamedParameter("_a2Land", "CH"), new NamedParameter("_vKRechnungsempfaenger", rechnungsempfaenger), new NamedParameter("_rELand", "")
                }, out _, out _);
                Assert.Equal("CH", Prepare("D900").TryGetItem("_rELand").Value);
                Assert.Equal("AT", Prepare("D100").TryGetItem("_rELand").Value);

                bool Validate(string abgangsort, string lieferland)
                {
                    new SteuerfaelleSteuercodeValidate().Run(man, new NamedParameters
                    {
                        new NamedParameter("_abgangsort", abgangsort), new NamedParameter("_lieferland", lieferland), new NamedParameter("_rELand", "AT")
                    }, out var cancel, out _);
                    return !cancel;
                }
                Assert.True(Validate("LAGER-DE", "AT"));
                Assert.False(Validate("LAGER-DE", "FR"));
                Assert.True(Validate("", "FR"));
                new SteuerfaelleSteuercodeValidate().Run(man, new NamedParameters(), out var ohne, out var meldung);
                Assert.True(ohne);
                Assert.Contains("_abgangsort", meldung);
            }
        }

        // STF-05: the licence of app 94 is refused by the licence library: the edit call ends without a licence, and the
        // licence read behind it reports the refusal.
        [Fact]
        public void Licence_IsRefused()
        {
            using (var man = WawiStammdatenDatabase.Open(WawiStammdatenDatabase.NewFile("steuerfaelle.sql")))
            {
                Assert.Equal(string.Empty, new AppLibrarySecurity().Run(man, "SecurityLicenseEdit"));
                var errors = new ApplicationStateInfo();
                belnetor.Sage100.Integration.Security.GetLicense(man, 94, "erweiterte Steuerfälle", 2, false, false, true, errors);
                Assert.NotEqual(0, errors.Count);
            }
        }
    }
}
