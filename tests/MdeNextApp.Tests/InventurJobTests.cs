namespace MdeNextApp.Tests
{
    /// <summary>Inventory count (APP-08) and special documents (APP-10) on the started app against the started server (seed-inv.sql).</summary>
    [Collection("app")]
    public class InventurJobTests(AppFixture app)
    {
        // A tap on the row of a list page (once the list has loaded).
        async Task Tap<T>(System.Func<T, bool> row)
        {
            var list = (SelectItemBaseViewModel<T>)(await app.WaitFor<SearchableSelectItemPage>()).BindingContext;
            for (var i = 0; i < 50 && !list.ListSource.Any(row); i++) await Task.Delay(100);
            list.SubmitItem(list.ListSource.Single(row));
        }

        // The inventory type: count list 9401 tapped in the list of open count lists, then the capture page.
        async Task<PositionErfassungViewModel> OpenCountList()
        {
            await app.OpenBelegart("INV");
            await Tap<MdeBelegListItem>(l => l.ReferenzBelID == 9401);
            return await app.OpenCapture();
        }

        // The bin from the list the bin button opens (for the inventory type: the bins of the count list).
        async Task<string[]> SelectBin(PositionErfassungViewModel vm, string bin)
        {
            vm.SelectLagerPlatzCommand.Execute(null);
            var list = (SelectItemBaseViewModel<LagerplaetzeItem>)(await app.WaitFor<SearchableSelectItemPage>()).BindingContext;
            for (var i = 0; i < 50 && !list.ListSource.Any(); i++) await Task.Delay(100);
            var offered = list.ListSource.Select(b => b.Kurzbezeichnung).OrderBy(b => b).ToArray();
            await Tap<LagerplaetzeItem>(b => b.Kurzbezeichnung == bin);
            await app.WaitFor<ErfassungPositionenPage>();
            await Task.Delay(500);
            return offered;
        }

        // Save on the inventory type: the next document of the count list opens (its capture page).
        async Task<PositionErfassungViewModel> SaveAndNext(PositionErfassungViewModel vm)
        {
            await app.SaveBeleg(vm);
            for (var i = 0; i < 100 && (app.Top as ErfassungPositionenPage)?.BindingContext is var next && (next == null || next == vm); i++) await Task.Delay(100);
            return await app.OpenCapture();
        }

        // The back key on the capture page (nothing captured): the workflow ends on the document-type page.
        async Task Close()
        {
            app.Top.SendBackButtonPressed();
            await app.WaitFor<BelegartPage>();
            await Task.Delay(500);
        }

        const string Saved = "select b.Empfaenger, b.Referenznummer, p.Artikelnummer, p.Menge, p.LagerPlatzID, p.PosType from abaMdeBelegePositionen p "
            + "join abaMdeBelege b on b.MdeBelID = p.MdeBelID and b.MachineID = p.MachineID where b.MdeBelegkennzeichen = @kz and p.LagerPlatzID = @bin";

        [Fact]
        public async Task CountListIsCountedBinByBinAndSavedOnTheServer()
        {
            var vm = await OpenCountList();
            var offered = await SelectBin(vm, "INV-01");
            await app.EnterArticle(vm, "INV-1");
            await app.EnterMenge(vm, "18");
            var next = await SaveAndNext(vm);   // the next document stays on count list 9401, not asked again
            Assert.Equal(("9401", 0), (next.MdeBuilder.MdeBeleg.Empfaenger, next.MdeBuilder.MdeBeleg.Positionen.Count));
            await Close();

            Assert.Equal(new[] { "INV-01", "INV-03" }, offered);
            using var server = app.Server();
            var pos = server.QuerySingle(Saved, new { kz = "INV", bin = 9401 });
            Assert.Equal(("9401", "Inventur INV", "INV-1", 18m), ((string)pos.Empfaenger, (string)pos.Referenznummer, (string)pos.Artikelnummer, (decimal)pos.Menge));
        }

        [Fact]
        public async Task ABinOutsideTheCountListIsRefusedAndAnEmptyBinIsCountedAsEmpty()
        {
            var vm = await OpenCountList();
            await app.EnterBin(vm, "INV-02");
            Assert.Null(vm.MdeBelegPosition.Lagerplatz);
            Assert.Equal("", vm.Kurzbezeichnung);
            lock (Xamarin.CommunityToolkit.Extensions.VisualElementExtension.Messages)   // the error the person sees
                Assert.Contains(Xamarin.CommunityToolkit.Extensions.VisualElementExtension.Messages, m => m.Text.Contains("INV-02, Inventur INV"));

            await SelectBin(vm, "INV-03");
            vm.LeerInventurLagerplatzCommand.Execute(null);   // "bin is empty"
            await Task.Delay(1000);
            await SaveAndNext(vm);
            await Close();

            using var server = app.Server();
            var pos = server.QuerySingle(Saved, new { kz = "INV", bin = 9403 });
            Assert.Equal((short)MdePositionsType.InventurLeerLagerplatz, (short)pos.PosType);
        }

        [Fact]
        public async Task SpecialDocumentCapturesAPositionAndSavesItOnTheServer()
        {
            await app.OpenBelegart("INVS");
            await app.SaveAndConfirm(await app.CapturePosition("INV-02", "INV-1", "4"));

            using var server = app.Server();
            var pos = server.QuerySingle(Saved, new { kz = "INVS", bin = 9402 });
            Assert.Equal(("INV-1", 4m), ((string)pos.Artikelnummer, (decimal)pos.Menge));
        }
    }
}
