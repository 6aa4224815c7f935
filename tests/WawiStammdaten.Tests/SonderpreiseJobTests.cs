using System.Linq;
using Dapper;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Wawi.ErwKundLiefPflege.ErwPreiserfassung;
using belnetor.Sage100.Wawi.ErwKundLiefPflege.ErwPreiserfassung.GARRITIX;
using Renlarex.OfficeLine.Shared.Customizing;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.OfficeLine.Wawi.Tools;
using Xunit;
using L = Renlarex.OfficeLine.Shared.Customizing.GarritixDefinitionManager.GarritixListId;

namespace WawiStammdaten.Tests
{
    public class SonderpreiseJobTests
    {
        // EKL-07: an explicit article price refresh on the order confirmation of D100 puts the special price of the
        // highest quantity step reached (36 pieces: 0.42 from 20, not 0.45 from 1, not the expired 0.10) and the
        // special discount of the delivery week (3.5 % from 30 pieces) into the line; the 10-piece line only reaches the
        // 0.45 step and no discount step, so it keeps its discount.
        [Fact]
        public void RefreshArtikelpreis_TakesSpecialPriceAndDiscount()
        {
            using (var man = WawiStammdatenDatabase.Open(WawiStammdatenDatabase.NewFile("ekl-07.sql")))
            {
                var beleg = new Beleg(man, Erfassungsart.Verkauf);
                beleg.Load(1);
                var handler = new GarritixHandler();
                foreach (var pos in beleg.Positionen.Cast<BelegPosition>())
                    Assert.True(handler.Entry(new GarritixContextBelegPosition(man, L.BelegpositionRefreshArtikelpreis, pos)));
                var lines = beleg.Positionen.Cast<BelegPosition>().Select(p => (p.MengeBasis, p.Einzelpreis, p.Rabatt)).ToList();
                Assert.Equal(new[] { (36m, 0.42m, 3.5m), (10m, 0.45m, 0m) }, lines);
            }
        }

        // EKL-07: taking a discount list into the special discounts of a customer twice keeps one row per article step,
        // filed under the list.
        [Fact]
        public void UebernahmePreislisteInSonderrabatte_TwiceKeepsOneRowUnderTheList()
        {
            using (var man = WawiStammdatenDatabase.Open(WawiStammdatenDatabase.NewFile("ekl-07.sql")))
            {
                man.MainDevice.Execute("DELETE FROM abaErwPreiserfassungSonderrabatte");
                man.MainDevice.Execute("INSERT INTO ELBELORRabattlisten (Mandant, ID, Bezeichnung, GueltigVon, GueltigBis) VALUES (1, 5, 'Aktion', '2027-01-04', '2027-01-31')");
                man.MainDevice.Execute("INSERT INTO ELBELORRabattlistenArtikel (Mandant, ID, ListeID, Artikelnummer, AuspraegungID, AbMenge, Rabattsatz) VALUES (1, 77, 5, 'A-100', 0, 10, 3.5)");
                RabattlistenFunctions.UebernahmePreislisteInSonderrabatte(man, 5, "D100", "D100");
                RabattlistenFunctions.UebernahmePreislisteInSonderrabatte(man, 5, "D100", "D100");
                Assert.Equal(new[] { 5 }, man.MainDevice.RealConnection().Query<int>("SELECT PreislisteID FROM abaErwPreiserfassungSonderrabatte").ToArray());
            }
        }
    }
}
