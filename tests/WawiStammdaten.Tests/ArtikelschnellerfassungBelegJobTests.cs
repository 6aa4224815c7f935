using System;
using System.Linq;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.OfficeLine.Wawi.BelegProxyEngine;
using Renlarex.OfficeLine.Wawi.Tools;
using Renlarex.Shared.RealTimeData.Common;
using Xunit;
using L = Renlarex.OfficeLine.Shared.Customizing.GarritixDefinitionManager.GarritixListId;

namespace WawiStammdaten.Tests
{
    /// <summary>The quick article entry's document side (139) and its licence (047) on data/ase-03.sql.</summary>
    public class ArtikelschnellerfassungBelegJobTests
    {
        private static string NewFile() => WawiStammdatenDatabase.NewFile("ase-03.sql");

        // ASE-03: the service calls of the create-document points take the rows of session 7 with an entered quantity
        // (12 of row 1, not row 2) into the document: into the loaded document 1 (Belegerfassung), and into a new order
        // confirmation VVB for D100 (Stammdaten, values in SubAction); another service call leaves the document alone.
        [Fact]
        public void CreateBeleg_FromHistorie()
        {
            using (var man = WawiStammdatenDatabase.Open(NewFile()))
            {
                var handler = new belnetor.Sage100.Wawi.Artikelschnellerfassung.GARRITIX.GarritixHandler();
                var beleg = new Beleg(man, Erfassungsart.Verkauf);
                Assert.True(beleg.Load(1));
                var vorher = beleg.Positionen.Count;
                var ctx = new GarritixContextBelegProxyServiceCall(man, L.GARRITIX_Belegproxy_AfterCreateBelegObjektWawi, beleg, "abaHistorieCreateBelegBelegerfassung");
                ctx.NamedParameters.Add(new NamedParameter("ConnID", 7));
                ctx.NamedParameters.Add(new NamedParameter("Liefertermin", new DateTime(2026, 12, 24)));
                Assert.True(handler.Entry(ctx));
                var neu = beleg.Positionen.Skip(vorher).Single();
                Assert.Equal(("A-100", 12m, new DateTime(2026, 12, 24)), (neu.Artikelnummer, neu.Menge, neu.Liefertermin));

                ctx = new GarritixContextBelegProxyServiceCall(man, L.GARRITIX_Belegproxy_BeforeCreateBelegObjektWawi, null, "abaHistorieCreateBelegStammdaten");
                ctx.NamedParameters.Add(new NamedParameter("SubAction", "Kennzeichen:=VVB;HistorieModus:=1;ConnID:=7;Kto:=D100;Liefertermin:=2026-12-24"));
                Assert.True(handler.Entry(ctx));
                Assert.Equal(("VVB", "D100", 1), (ctx.Beleg.Kennzeichen, ctx.Beleg.A0Konto, ctx.Beleg.Positionen.Count));
                Assert.Equal(12m, ctx.Beleg.Positionen[0].Menge);

                var andere = new GarritixContextBelegProxyServiceCall(man, L.GARRITIX_Belegproxy_AfterCreateBelegObjektWawi, beleg, "andererCall");
                Assert.True(handler.Entry(andere));
                Assert.Equal(vorher + 1, beleg.Positionen.Count);
            }
        }

        // ASE-02 (through the form's data service, 047): GetItem of session 7 sends both history rows with their
        // entered quantities; Save takes a quantity entered in the form back into the session's rows, keeping the others.
        [Fact]
        public void HistorieDataService_GetItemAndSave()
        {
            using (var man = WawiStammdatenDatabase.Open(NewFile()))
            {
                var ds = new belnetor.Sage100.Wawi.Artikelschnellerfassung.RealTimeData.DataService.HistorieDataService();
                ds.Initialize(man);
                var request = new Renlarex.Core.Data.DataContainer();
                request.Fill("ConnID", 7); request.Fill("HistorieModus", 0);
                Renlarex.Core.Data.DataContainer data = ds.Execute(new DataServiceExecuteRequest { MethodName = "DataServiceExecuteGetItem", Data = request });
                var rows = (Renlarex.Core.Data.DataContainerSet)data.GetChild("HistoriePositionenContainer");
                Assert.Equal(2, Convert.ToInt32(data["Anzahl"]));
                Assert.Equal(new[] { 12m, 0m }, rows.Select(r => Convert.ToDecimal(r["MengeEingabe"])).ToArray());

                rows[1]["MengeEingabe"] = 3m;
                data = ds.Execute(new DataServiceExecuteRequest { MethodName = "DataServiceExecuteSave", Data = data });
                Assert.True(Convert.ToBoolean(data["IstDirty"]));
                var manager = new belnetor.Sage100.Wawi.Artikelschnellerfassung.BusinessLogic.HistorieManager(man, 7, belnetor.Artikelschnellerfassung.abaEnum.HistorieModus.None);
                manager.Load();
                Assert.Equal(new[] { 12m, 3m }, manager.HistoriePositionen.Select(p => p.MengeEingabe).ToArray());
            }
        }

        // ASE-04: the licence of app 12 (AppLibrary SecurityLicenseEdit): the licence library refuses it; the call logs the
        // refusal and answers with an empty text.
        [Fact]
        public void Licence_EditRefused()
        {
            using (var man = WawiStammdatenDatabase.Open(NewFile()))
            {
                Assert.Equal(string.Empty, new belnetor.Sage100.Wawi.Artikelschnellerfassung.RealTimeData.AppLibraryCalls.AppLibrarySecurity().Run(man, "SecurityLicenseEdit"));
                var errors = new ApplicationStateInfo();
                belnetor.Sage100.Integration.Security.GetLicense(man, 12, "Artikelschnellerfassung", 1, true, false, true, errors);
                Assert.NotEqual(0, errors.Count);
            }
        }
    }
}
