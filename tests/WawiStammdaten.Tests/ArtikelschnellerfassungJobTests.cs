using System.Linq;
using belnetor.Artikelschnellerfassung.abaEnum;
using belnetor.Sage100.Wawi.Artikelschnellerfassung.BusinessLogic;
using Xunit;

namespace WawiStammdaten.Tests
{
    /// <summary>The quick article entry (046) on the seed's December documents of customer D100 (data/ase.sql).</summary>
    public class ArtikelschnellerfassungJobTests
    {
        // ASE-01: the history for an order confirmation of customer D100 (mode InEK: sales side) takes the article
        // positions of the source types (delivery note 6001, invoice 8001) of the last months; the newest first.
        // ASE-02: a quantity entered against a row is kept, and the filtered view sorts by the column asked for.
        [Fact]
        public void Historie_PrepareLoadAndEnterQuantity()
        {
            using (var man = WawiStammdatenDatabase.Open(WawiStammdatenDatabase.NewFile("ase.sql")))
            {
                var manager = new HistorieManager(man, 7, HistorieModus.InEK);
                Assert.True(manager.Validate("VVB"));
                manager.Prepare("D100");
                manager.Load();
                Assert.Equal(new[] { 8001, 6001 }, manager.HistoriePositionen.Select(p => p.Belegnummer).ToArray());
                Assert.All(manager.HistoriePositionen, p => Assert.Equal(36m, p.Menge));
                manager.SavePositionMenge(2, 5);
                manager.Load("A-100", string.Empty, null, "Belegnummer");
                Assert.Equal(new[] { 6001, 8001 }, manager.HistoriePositionen.Select(p => p.Belegnummer).ToArray());
                Assert.Equal(5m, manager.HistoriePositionen.First().MengeEingabe);
            }
        }

        // ASE-02 (the form's data service, 047): GetItem with the key "mode|account|session" prepares the history of
        // session 7, the session named by the key's last part, not by its mode.
        [Fact]
        public void HistorieDataService_GetItem_PreparesTheKeysSession()
        {
            using (var man = WawiStammdatenDatabase.Open(WawiStammdatenDatabase.NewFile("ase.sql")))
            {
                var ds = new belnetor.Sage100.Wawi.Artikelschnellerfassung.RealTimeData.DataService.HistorieDataService();
                ds.Initialize(man);
                Assert.NotNull(ds.GetItem(new Renlarex.Shared.RealTimeData.Common.DataActionRequest { Key = (int)HistorieModus.InEK + "|D100|7" }).Data);
                var manager = new HistorieManager(man, 7, HistorieModus.InEK);
                manager.Load();
                Assert.Equal(new[] { 8001, 6001 }, manager.HistoriePositionen.Select(p => p.Belegnummer).ToArray());
            }
        }
    }
}
