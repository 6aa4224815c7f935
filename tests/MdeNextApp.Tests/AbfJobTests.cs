/*
 * Drives goods receipt and picking on the headless app as a person would. Each test opens a
 * document type by its code, picks a process or target document, captures bin, article and
 * quantity, saves, and then reads what the server stored. All tests share one AppFixture (app,
 * server and database), so each one ends back on the document-type page, and the reservation test
 * removes the row it adds. The toast list only ever grows, so assertions read either its last
 * entry or the entries added after a recorded count.
 */
using Rg.Plugins.Popup.Services;
using Xamarin.CommunityToolkit.Extensions;

namespace MdeNextApp.Tests
{
    /// <summary>Goods receipt and picking ("Abfertigung") as a person drives them on the started app, against the started server.</summary>
    [Collection("app")]
    public class AbfJobTests(AppFixture app)
    {
        [Fact]
        public async Task GoodsReceiptAgainstAPurchaseProcessIsCapturedAndSaved()
        {
            // AEK opens the process selection; SetCommand looks up the typed process and fills in
            // its account, and ApplyCommand moves on to capture.
            await app.OpenByKennzeichen("AEK");
            var vorgang = (VorgangViewModel)(await app.WaitFor<VorgangSelectPage>()).BindingContext;
            vorgang.VorgangCaption = "9601";   // the process number, as scanned from the delivery note
            await vorgang.SetCommand.ExecuteAsync();
            Assert.Equal("K-ABF1", vorgang.Kto);
            await vorgang.ApplyCommand.ExecuteAsync();

            // the document type's server event refuses 12 pieces; 8 are taken
            var vm = await app.CapturePosition("ABF-01", "ABF-1", "12");
            var popup = (DialogBasePopUpPage)PopupNavigation.Instance.PopupStack.Last();
            Assert.Equal("Menge 12 zu groß für ABF-1", popup.Message);
            await AppFixture.ConfirmYes();
            Assert.Empty(vm.MdeBuilder.MdeBeleg.Positionen);
            await app.EnterMenge(vm, "8");
            await app.SaveAndConfirm(vm);

            using var server = app.Server();
            var beleg = server.QuerySingle("select MdeBelID, VorgangID, Empfaenger, ReferenzTyp from abaMdeBelege where MachineID = 'HEADLESS-01' and MdeBelegkennzeichen = 'AEK'");
            // The saved header refers to process 9601, the account K-ABF1 and reference type EK.
            Assert.Equal((9601L, "K-ABF1", "EK"), ((long)beleg.VorgangID, (string)beleg.Empfaenger, (string)beleg.ReferenzTyp));
            // The position is joined to its reference row on all three key columns: 8 pieces on
            // bin 9601, pointing at 96011 and 960101.
            var pos = server.QuerySingle("select p.Menge, p.LagerPlatzID, r.VorPosID, r.ReferenzBelPosID from abaMdeBelegePositionen p join abaMdeBelegePositionenReferenz r "
                + "on r.MachineID = p.MachineID and r.MdeBelID = p.MdeBelID and r.MdeBelPosID = p.MdeBelPosID where p.MdeBelID = @id and p.Artikelnummer = 'ABF-1'", new { id = (long)beleg.MdeBelID });
            Assert.Equal((8m, 9601L, 96011L, 960101L), ((decimal)pos.Menge, (long)pos.LagerPlatzID, (long)pos.VorPosID, (long)pos.ReferenzBelPosID));
            // the captured quantity stands in the scanned-positions table until the ERP books the document
            Assert.Equal(8m, server.QuerySingle<decimal>("select MengeBasis from abaTmpMDEGescanntePositionen where MdeBelID = @id", new { id = (long)beleg.MdeBelID }));
        }

        [Fact]
        public async Task PickingOfASalesProcessTakesTheOpenQuantityFromTheBin()
        {
            // AVK takes process 9602; this test checks no account at selection.
            await app.OpenByKennzeichen("AVK");
            var vorgang = (VorgangViewModel)(await app.WaitFor<VorgangSelectPage>()).BindingContext;
            vorgang.VorgangCaption = "9602";
            await vorgang.SetCommand.ExecuteAsync();
            await vorgang.ApplyCommand.ExecuteAsync();
            // more than the bin holds is refused (the document type checks the stock); the open 3 are taken
            var vm = await app.CapturePosition("ABF-01", "ABF-1", "25");
            // The refusal appears as the latest toast, not as a popup, and leaves no position
            // behind.
            Assert.Equal("Fehler: Menge ist größer als Lagerbestand", VisualElementExtension.Messages.Last().Text);
            Assert.Empty(vm.MdeBuilder.MdeBeleg.Positionen);
            await app.EnterMenge(vm, "3");
            await app.SaveAndConfirm(vm);

            using var server = app.Server();
            var beleg = server.QuerySingle("select MdeBelID, VorgangID, Empfaenger, ReferenzTyp from abaMdeBelege where MachineID = 'HEADLESS-01' and MdeBelegkennzeichen = 'AVK'");
            Assert.Equal((9602L, "D-ABF1", "VK"), ((long)beleg.VorgangID, (string)beleg.Empfaenger, (string)beleg.ReferenzTyp));
            var pos = server.QuerySingle("select p.Menge, p.LagerPlatzID, r.ReferenzBelPosID from abaMdeBelegePositionen p join abaMdeBelegePositionenReferenz r "
                + "on r.MachineID = p.MachineID and r.MdeBelID = p.MdeBelID and r.MdeBelPosID = p.MdeBelPosID where p.MdeBelID = @id", new { id = (long)beleg.MdeBelID });
            // The 3 pieces come from bin 9601 and refer to position 960201 of the sales process.
            Assert.Equal((3m, 9601L, 960201L), ((decimal)pos.Menge, (long)pos.LagerPlatzID, (long)pos.ReferenzBelPosID));
        }

        // Type AWE: the list of target documents, a tap on 9603, the start bin of the route.
        async Task OpenTargetDocument9603()
        {
            await app.OpenByKennzeichen("AWE");
            var list = (SelectItemBaseViewModel<MdeBelegListItem>)(await app.WaitFor<SearchableSelectItemPage>()).BindingContext;
            // The pause lets the list load; Single throws if 9603 is missing or listed twice.
            await Task.Delay(500);
            list.SubmitItem(list.Data.Single(d => d.MdeBelID == 9603));
            var lp = (LpViewModel)(await app.WaitFor<LpSelectPage>()).BindingContext;
            lp.Kurzbezeichnung = "ABF-01";
            // Submitting ABF-01 as the route's start bin opens the capture page, which OpenCapture
            // then waits for.
            await lp.SubmitLagerplatzCommand.ExecuteAsync();
        }

        [Fact]
        public async Task GoodsReceiptAgainstATargetDocumentLocksItAndFollowsTheServersRoute()
        {
            await OpenTargetDocument9603();
            var page = await app.OpenCapture();

            using var server = app.Server();
            const string target = "select InBearbeitung, IstBearbeitet from abaMdeBelege where MachineID = 'SERVER' and MdeBelID = 9603";
            Assert.Equal("mde1", server.QuerySingle(target).InBearbeitung);   // locked for the user while captured
            Assert.Equal((1, 9601), (page.MdeBelegPosition.SollBelegPosition.MdeBelPosID, page.MdeBelegPosition.LagerPlatzID));   // the route's next position
            // One position of 6 pieces, saved straight away.
            await app.SaveAndConfirm(await app.CapturePosition("ABF-01", "ABF-1", "6"));

            var after = server.QuerySingle(target);
            Assert.Equal((null, -1L), ((string)after.InBearbeitung, (long)after.IstBearbeitet));   // released, marked as worked on
            // The app's document belongs to HEADLESS-01 and points back to 9603 through
            // ReferenzMdeBelId; its position refers to target position 1.
            var pos = server.QuerySingle("select p.Menge, p.SollbelegBelPosId from abaMdeBelegePositionen p join abaMdeBelege b on b.MachineID = p.MachineID and b.MdeBelID = p.MdeBelID "
                + "where b.MachineID = 'HEADLESS-01' and b.ReferenzMdeBelId = 9603");
            Assert.Equal((6m, 1L), ((decimal)pos.Menge, (long)pos.SollbelegBelPosId));
        }

        [Fact]
        public async Task PickingMoreThanTheUnreservedStockIsShownAsAWarning()
        {
            // 18 of the 20 pieces on ABF-01 are reserved for another order; type AVK warns (property 10008 = 1)
            using var server = app.Server();
            // 20 pieces minus 18 reserved leaves 2 free, so the 3 requested below trigger the
            // warning.
            server.Execute("INSERT INTO abaReservierungen (Mandant, Type, BelID, BelPosID, PlatzID, Artikelnummer, AuspraegungID, MengeBasis, ReservierungWirkung, IstGeloescht, IstTemporaer) "
                + "VALUES (1, 0, 9699, 1, 9601, 'ABF-1', 0, 18, 1, 0, 0)");
            try
            {
                await app.OpenByKennzeichen("AVK");
                var vorgang = (VorgangViewModel)(await app.WaitFor<VorgangSelectPage>()).BindingContext;
                vorgang.VorgangCaption = "9602";
                await vorgang.SetCommand.ExecuteAsync();
                await vorgang.ApplyCommand.ExecuteAsync();
                var messages = VisualElementExtension.Messages;
                // Counting first limits the check to messages this capture shows.
                var before = messages.Count;
                await app.CapturePosition("ABF-01", "ABF-1", "3");
                Assert.Contains(messages.Skip(before), m => m.Text.StartsWith("Fehler: Menge ist größer als Lagerbestand und Reservierung"));

                // Dropping the capture brings the shared app back to the document-type page for
                // the next test.
                app.Top.SendBackButtonPressed();   // the capture is given up
                await AppFixture.ConfirmYes();
                await app.WaitFor<BelegartPage>();
                await Task.Delay(500);
            }
            finally
            {
                // Removing the reservation keeps the shared server database as the other tests
                // expect it.
                server.Execute("delete from abaReservierungen where BelID = 9699");
            }
        }

        [Fact]
        public async Task CancellingACaptureReleasesTheTargetDocumentAndDropsItsScannedPositions()
        {
            await OpenTargetDocument9603();
            var vm = await app.CapturePosition("ABF-01", "ABF-1", "4");
            // This id is the app's own document; its scanned rows are counted under machine
            // HEADLESS-01.
            var mdeBelId = vm.MdeBuilder.MdeBeleg.MdeBelID;
            using var server = app.Server();
            const string scanned = "select count(*) from abaTmpMDEGescanntePositionen where MachineID = 'HEADLESS-01' and MdeBelID = @mdeBelId";
            Assert.Equal(1, server.QuerySingle<int>(scanned, new { mdeBelId }));

            app.Top.SendBackButtonPressed();   // the device's back key; the app asks before it drops the captured position
            await AppFixture.ConfirmYes();
            await app.WaitFor<BelegartPage>();
            await Task.Delay(500);

            // Cancelling removes the scanned row and clears the lock on 9603.
            Assert.Equal(0, server.QuerySingle<int>(scanned, new { mdeBelId }));
            Assert.Null(server.QuerySingle<string>("select InBearbeitung from abaMdeBelege where MachineID = 'SERVER' and MdeBelID = 9603"));
        }
    }
}
