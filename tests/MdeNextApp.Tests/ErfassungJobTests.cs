/*
 * Drives the capture extras on the started app and checks what reaches the server. Capture opens a
 * document type through the fixture, enters bin and article, and runs an optional callback for the
 * pages the type pushes after the article. It then enters the quantity. FillUserField answers the
 * single-field user-fields page. Tests that give up a capture press back and confirm, so the app
 * is left on the document-type page for the next test in the shared collection. Server checks
 * filter on machine HEADLESS-01 and on the document type or quantity the test used.
 */
using System;
using System.IO;
using belnetor.Mde.Next.Controls;
using Xamarin.Forms;

namespace MdeNextApp.Tests
{
    /// <summary>
    /// The capture extras as a person works them on the started app against the started server: photos, memo,
    /// user fields and signature of a document (APP-16); article search, position list and details (APP-13).
    /// </summary>
    [Collection("app")]
    public class ErfassungJobTests(AppFixture app)
    {
        // Opens document type kz (tapped as on the document-type page: the tap reloads the type by its Kennzeichen)
        // and captures bin, article and quantity on the capture page.
        async Task<PositionErfassungViewModel> Capture(string kz, string bin, string article, string menge, Func<Task> afterArticle = null)
        {
            // Returns the capture page's view model, which callers keep for later commands such as
            // saving.
            var vm = await app.OpenCapture(kz);
            await app.EnterBin(vm, bin);
            await app.EnterArticle(vm, article, wait: 0);
            // The callback runs before the quantity, because the pages opened by entering the
            // article must be answered first.
            if (afterArticle != null) await afterArticle();
            await Task.Delay(1000);
            // The 1 s pause before lets the capture page take back the article before the quantity
            // goes in.
            await app.EnterMenge(vm, menge);
            return vm;
        }

        // Types a value into the only field of the user-fields page and confirms it.
        async Task FillUserField(string value)
        {
            var fields = await app.WaitFor<UserFieldsPage>();
            var entry = fields.FindByName<StackLayout>("UserStack").Children.OfType<IconedEntry>().Single();
            entry.Text = value;
            // The entry's own submit is run and given 500 ms before the page is confirmed.
            entry.SubmitCommand.Execute(null);
            await Task.Delay(500);
            fields.SubmitCommand.Execute(null);
        }

        [Fact]
        public void LeavingAFieldRunsTheUnfocusedCommandSetInCode()
        {
            var ran = false;
            // The command is set in code, not bound, and the inner entry is found by its name
            // inside the control.
            var field = new IconedEntry { UnfocusedCommand = new Command(() => ran = true) };
            var entry = (IElementController)field.FindByName<MdeEntry>("entryElement");
            // Focus is set the way a renderer sets it, true then false, so the control sees a real
            // change of focus.
            entry.SetValueFromRenderer(VisualElement.IsFocusedPropertyKey, true);
            entry.SetValueFromRenderer(VisualElement.IsFocusedPropertyKey, false);   // the person leaves the field
            Assert.True(ran);
        }

        /// <summary>
        /// The photo's bytes; the test writes them to a file and later compares them byte for byte
        /// with the stored photo.
        /// </summary>
        static readonly byte[] Png = Convert.FromBase64String("iVBORw0KGgoAAAANSUhEUgAAAAEAAAABCAYAAAAfFcSJAAAADUlEQVR42mP8z8BQDwAEhQGAhKmMIQAAAABJRU5ErkJggg==");

        [Fact]
        public async Task DocumentKeepsPhotoMemoUserFieldAndSignature()
        {
            // the type asks for the position's user field when the article is entered; then, on the position tab of the
            // photo page, the camera icon takes two photos, the second is opened and deleted
            var photo = Path.Combine(app.DataDir, "ex-photo.png");
            // Written to the fixture's data folder, so the camera stub can return the file as a
            // taken photo.
            File.WriteAllBytes(photo, Png);
            var vm = await Capture("EXS", "EX-01", "EX-1", "91", async () =>
            {
                var fields = await app.WaitFor<UserFieldsPage>();
                var hinweis = fields.FindByName<StackLayout>("UserStack").Children.OfType<IconedEntry>().Single();
                hinweis.RightIconTappedCommand.Execute(null);   // the field's list of values
                var values = (ListViewWithFilterViewModel<string>)(await app.WaitFor<ListViewWithFilterPage>()).BindingContext;
                // The value is picked from the field's list; Single throws if the list lacks it or
                // has it twice.
                values.SelectedObject = values.Items.Single(v => v == "Ecke beschädigt");
                await values.ItemSelectedCommand.ExecuteAsync();
                await app.WaitFor<UserFieldsPage>();
                await Task.Delay(500);
                // Confirms the user fields, which returns to the capture page.
                fields.SubmitCommand.Execute(null);
                var erfassung = (PositionErfassungViewModel)(await app.WaitFor<ErfassungPositionenPage>()).BindingContext;
                await Task.Delay(500);
                erfassung.ShowPhotoCommand.Execute(null);
                var photos = await app.WaitFor<MdeBelegeBilderPage>();
                await Task.Delay(300);
                // Position mode, so the photos attach to the position rather than to the document.
                photos.SetModeCommand.Execute(BildMode.Position);
                await Task.Delay(300);
                var grid = photos.FindByName<Grid>("picGrid");
                // The grid's only label is the camera icon.
                var camera = grid.Children.OfType<Label>().Single();
                for (var i = 0; i < 2; i++)
                {
                    // Each tap takes one queued file, so one file is queued before each of the two
                    // taps.
                    Xamarin.Essentials.Platform.Camera.Enqueue(photo);
                    ((TapGestureRecognizer)camera.GestureRecognizers.Single()).SendTapped(camera);
                    await Task.Delay(300);
                }
                // The last child of the grid is the cell of the second photo.
                var second = ((Grid)grid.Children.Last()).Children.OfType<Image>().Single();
                ((TapGestureRecognizer)second.GestureRecognizers.Single()).SendTapped(second);
                var bild = await app.WaitFor<MdeBelegBildPage>();
                bild.DeleteCommand.Execute(null);
                // Deleting asks first; the fixture answers yes.
                await AppFixture.ConfirmYes();
                await app.WaitFor<MdeBelegeBilderPage>();
                await Task.Delay(300);
                // One photo is left on the position and none on the document.
                Assert.Equal((1, 0), (erfassung.MdeBelegPosition.Bilder.Count, erfassung.MdeBuilder.MdeBeleg.Bilder.Count));
                photos.SubmitCommand.Execute(null);
                await app.WaitFor<ErfassungPositionenPage>();
            });

            // memo of the document
            vm.ShowMdeBelegKopfInfoCommand.Execute(null);
            var memo = await app.WaitFor<MemoPage>();
            memo.Memo = "Karton beschädigt";
            memo.SubmitCommand.Execute(null);
            await app.WaitFor<ErfassungPositionenPage>();

            // save: the type asks for its header user field, then for the signature
            await app.SaveBeleg(vm);
            await FillUserField("LS-4711");
            var sign = await app.WaitFor<SignaturePadPage>();
            sign.UnterschriftKlartext = "M. Muster";
            // A stroke is drawn so the pad is not empty when it is submitted.
            sign.FindByName<SignaturePad.Forms.SignaturePadView>("signatureView").AddStroke(new[] { new Point(1, 1), new Point(20, 8), new Point(40, 2) });
            sign.SubmitCommand.Execute(null);
            // Back on the document-type page means the document was saved.
            await app.WaitFor<BelegartPage>();
            await Task.Delay(500);

            using var server = app.Server();
            // QuerySingle: only one EXS document from this machine is expected on the server,
            // since the other EXS tests never finish a save.
            var beleg = server.QuerySingle("select MdeBelID, SessionID, Memo, USER_EXLieferschein from abaMdeBelege where MdeBelegkennzeichen = 'EXS' and MachineID = 'HEADLESS-01'");
            Assert.Equal(("Karton beschädigt", "LS-4711"), ((string)beleg.Memo, (string)beleg.USER_EXLieferschein));
            Assert.Equal("Ecke beschädigt", server.QuerySingle<string>("select USER_EXHinweis from abaMdeBelegePositionen where MdeBelID = @id and MachineID = 'HEADLESS-01'", new { id = (long)beleg.MdeBelID }));
            // Ordered by BildTyp with null read as 0, so the photo comes first and the signature
            // (type 1) second.
            var bilder = server.Query("select Bild, BildTyp, BildText, MdeBelPosID from abaMdeBelegeBilder where MdeBelID = @id and MachineID = 'HEADLESS-01' order by coalesce(BildTyp, 0)", new { id = (long)beleg.MdeBelID }).ToList();
            Assert.Equal(2, bilder.Count);
            Assert.Equal(Png, (byte[])bilder[0].Bild);   // the position's photo
            Assert.True(bilder[0].MdeBelPosID > 0L);
            Assert.Equal((1L, "M. Muster"), ((long)bilder[1].BildTyp, (string)bilder[1].BildText));   // the document's signature as PNG
            // The signature's first byte is 0x89, as every PNG starts, and it has no position ID,
            // so it belongs to the document.
            Assert.Equal((0x89, 0L), (((byte[])bilder[1].Bild)[0], (long?)bilder[1].MdeBelPosID ?? 0L));
        }
    
        [Fact]
        public async Task CancelledSignatureLeavesTheDocumentUnsaved()
        {
            var vm = await Capture("EXS", "EX-01", "EX-2", "92", async () =>
            {
                await FillUserField("ohne");   // not in the field's list: refused
                await Task.Delay(500);
                // Still on the user-fields page, so the value was refused.
                Assert.IsType<UserFieldsPage>(app.Top);
                await FillUserField("Nass");
            });
            // The header user field is answered, then the signature pad is closed with back
            // instead of signed.
            await app.SaveBeleg(vm);
            await FillUserField("LS-0001");
            (await app.WaitFor<SignaturePadPage>()).SendBackButtonPressed();

            // Back on the capture page, and the server has no position with quantity 92, so
            // nothing was saved.
            var page = await app.WaitFor<ErfassungPositionenPage>();
            await Task.Delay(500);
            using (var server = app.Server())
                Assert.Empty(server.Query("select 1 from abaMdeBelegePositionen where MachineID = 'HEADLESS-01' and Menge = 92"));
            page.SendBackButtonPressed();   // the capture is given up
            await AppFixture.ConfirmYes();
            await app.WaitFor<BelegartPage>();
        }

        [Fact]
        public async Task BackPressedTwiceClosesMemoAndSignatureOnce()
        {
            // back pressed twice before the page has gone: the page closes once, the capture page stays
            var vm = await Capture("EXS", "EX-01", "EX-2", "94", () => FillUserField("Nass"));
            var page = await app.WaitFor<ErfassungPositionenPage>();
            vm.ShowMdeBelegKopfInfoCommand.Execute(null);
            var memo = await app.WaitFor<MemoPage>();
            // The second press comes before the page has gone; it must not also close the capture
            // page.
            memo.SendBackButtonPressed();
            memo.SendBackButtonPressed();
            // Assert.Same checks that the very same capture page instance is still on top.
            Assert.Same(page, await app.WaitFor<ErfassungPositionenPage>());
            await app.SaveBeleg(vm);
            await FillUserField("LS-0002");
            var sign = await app.WaitFor<SignaturePadPage>();
            sign.SendBackButtonPressed();
            sign.SendBackButtonPressed();
            Assert.Same(page, await app.WaitFor<ErfassungPositionenPage>());
            await Task.Delay(500);
            page.SendBackButtonPressed();
            await AppFixture.ConfirmYes();
            await app.WaitFor<BelegartPage>();
        }

        [Fact]
        public async Task LineDeleteIconDeletesItsOwnLineNotTheSelectedOne()
        {
            var vm = await Capture("EXP", "EX-01", "EX-1", "5");
            // No quantity needed beyond the one the type suggests for EX-2.
            await app.EnterPosition(vm, "EX-01", "EX-2", "95");   // the quantity the type suggests
            vm.ShowPositionsCommand.Execute(null);
            var list = (BelegPositionenViewModel)(await app.WaitFor<BelegPositionenPage>()).BindingContext;
            var ist = list.MdeBelegPositionsGroupsShown.Single(g => g.Key == "ist");
            // EX-1 is the selected line, while the delete icon pressed below is on EX-2.
            list.SelectedObject = ist.Single(p => p.Artikelnummer == "EX-1");
            var line = ist.Single(p => p.Artikelnummer == "EX-2");
            line.DeletePositionCommand.Execute(line);   // the line's delete icon: its cell passes the line
            await Task.Delay(500);
            // EX-1, the selected line, is left.
            Assert.Equal("EX-1", ist.Single().Artikelnummer);
            // Returns to the capture page, and the capture is then given up so no document is
            // saved.
            list.AddNewPositionCommand.Execute(null);
            var page = await app.WaitFor<ErfassungPositionenPage>();
            await Task.Delay(1000);
            page.SendBackButtonPressed();   // the capture is given up
            await AppFixture.ConfirmYes();
            await app.WaitFor<BelegartPage>();
        }

        [Fact]
        public async Task ArticleSearchPositionListDetailsAndHeaderInfo()
        {
            // first position: EX-1 scanned; second: the article picked from the search list
            var vm = await Capture("EXP", "EX-01", "EX-1", "93");
            vm.SelectArtikelCommand.Execute(null);
            var search = (ListViewWithFilterViewModel<ArtikelItem>)(await app.WaitFor<ListViewWithFilterPage>()).BindingContext;
            search.Filter = "ex-2";
            System.Threading.SynchronizationContext.SetSynchronizationContext(new System.Threading.SynchronizationContext());   // typed on the UI thread, which has one
            // The context is removed again right after, so later awaits in the test run as before.
            await search.FilterCommand.ExecuteAsync();
            System.Threading.SynchronizationContext.SetSynchronizationContext(null);
            var found = search.Items.Single();
            Assert.Equal("EX-2", found.Artikelnummer);
            search.SelectedObject = found;
            await search.ItemSelectedCommand.ExecuteAsync();
            await app.WaitFor<ErfassungPositionenPage>();
            await Task.Delay(1000);
            Assert.Equal(("EX-2", "95"), (vm.MdeBelegPosition.Artikelnummer, vm.Menge));   // suggested from the type's article list
            // Entered without a quantity, so the suggested 95 is taken.
            await app.EnterMenge(vm);

            // the position list shows both; EX-2 is deleted there, then a new position is asked for
            vm.ShowPositionsCommand.Execute(null);
            var list = (BelegPositionenViewModel)(await app.WaitFor<BelegPositionenPage>()).BindingContext;
            var ist = list.MdeBelegPositionsGroupsShown.Single(g => g.Key == "ist");
            Assert.Equal(new[] { "EX-1", "EX-2" }, ist.Select(p => p.Artikelnummer).OrderBy(a => a));
            list.SelectedObject = ist.Single(p => p.Artikelnummer == "EX-2");
            // Called with no argument: the command deletes the selected line.
            list.DeletePositionCommand.Execute(null);
            await Task.Delay(500);
            Assert.Equal("EX-1", ist.Single().Artikelnummer);
            // a filter typed afterwards rebuilds the shown list: the deleted line stays away
            list.Filter = "EX";
            System.Threading.SynchronizationContext.SetSynchronizationContext(new System.Threading.SynchronizationContext());
            // SubmitCommand's AsyncCommand is awaited so the rebuilt list is ready for the assert.
            await ((MvvmHelpers.Commands.AsyncCommand)list.FilterCommand).ExecuteAsync();
            System.Threading.SynchronizationContext.SetSynchronizationContext(null);
            Assert.Equal("EX-1", list.MdeBelegPositionsGroupsShown.Single(g => g.Key == "ist").Single().Artikelnummer);
            list.AddNewPositionCommand.Execute(null);
            await app.WaitFor<ErfassungPositionenPage>();
            await Task.Delay(1000);

            // details of the captured position: memo tab, edited and kept on the position
            vm.ShowPositionsCommand.Execute(null);
            list = (BelegPositionenViewModel)(await app.WaitFor<BelegPositionenPage>()).BindingContext;
            // The only remaining line is opened again on the capture page.
            list.SelectedObject = list.MdeBelegPositionsGroupsShown.Single(g => g.Key == "ist").Single();
            await list.ItemSelectedCommand.ExecuteAsync();
            await app.WaitFor<ErfassungPositionenPage>();
            await Task.Delay(500);
            vm.ShowPositionInfoCommand.Execute(null);
            var details = await app.WaitFor<BelegPositiondetailsPage>();
            // the article's picture (a document of the ERP's collection folder) in the picture tab, opened by a tap
            var picture = Path.Combine(app.DataDir, "ex-1.png");
            File.WriteAllBytes(picture, Png);
            using (var erp = app.Server())
                erp.Execute("insert into ELBELORSammelmappen (Mandant, Typ, Schluessel, Schluessel2, Titel, Quelle) values (1, 2, 'EX-1', '0', 'Ansicht', @picture)", new { picture });
            details.CurrentPage = details.FindByName<ContentPage>("PositionArtikelInfoArtikelBild");
            var pictures = details.FindByName<Grid>("GridPictures");
            // The picture grid fills in the background; this polls up to 50 × 100 ms.
            for (var i = 0; i < 50 && pictures.Children.Count == 0; i++) await Task.Delay(100);
            var image = ((Grid)pictures.Children.Single()).Children.OfType<Image>().Single();
            ((TapGestureRecognizer)image.GestureRecognizers.Single()).SendTapped(image);
            Assert.Equal("Ansicht", (await app.WaitFor<PicturePage>()).TitleCaption);
            await app.Top.Navigation.PopAsync();
            await app.WaitFor<BelegPositiondetailsPage>();
            var memo = details.FindByName<ContentPage>("PositionArtikelInfoMemo").BindingContext;   // the tab's view model is internal
            System.Reflection.PropertyInfo Prop(string name) => memo.GetType().GetProperty(name);
            ((System.Windows.Input.ICommand)Prop("SetMemoEditableCommand").GetValue(memo)).Execute(null);
            Prop("Memo").SetValue(memo, "Ecke oben");
            ((System.Windows.Input.ICommand)Prop("SaveMemoCommand").GetValue(memo)).Execute(null);
            details.SubmitCommand.Execute(null);
            await app.WaitFor<ErfassungPositionenPage>();

            // header info of a purchase-referring document: its user field
            vm.ShowMdeBelegKopfInfoCommand.Execute(null);
            var kopf = await app.WaitFor<BelegKopfInfoPage>();
            await Task.Delay(300);
            // This type's header info shows exactly one user field.
            var lieferschein = kopf.FindByName<StackLayout>("UserFieldsStack").Children.OfType<IconedEntry>().Single();
            lieferschein.Text = "LS-0815";
            kopf.SubmitCommand.Execute(null);
            await app.WaitFor<ErfassungPositionenPage>();

            await app.SaveAndConfirm(vm);
            using var server = app.Server();
            Assert.Equal("LS-0815", server.QuerySingle<string>("select USER_EXLieferschein from abaMdeBelege where MdeBelegkennzeichen = 'EXP' and MachineID = 'HEADLESS-01'"));
            // Single: EX-2 was deleted, so only EX-1 with its quantity and memo reaches the
            // server.
            var pos = server.Query("select p.Artikelnummer, p.Menge, p.Memo from abaMdeBelegePositionen p join abaMdeBelege b on b.MdeBelID = p.MdeBelID and b.MachineID = p.MachineID "
                + "where b.MdeBelegkennzeichen = 'EXP' and p.MachineID = 'HEADLESS-01'").Single();
            Assert.Equal(("EX-1", 93m, "Ecke oben"), ((string)pos.Artikelnummer, (decimal)pos.Menge, (string)pos.Memo));
        }

        [Fact]
        public async Task BinStockOffersSeveralArticlesAtOnce()
        {
            var vm = await app.OpenCapture("EXM");
            // Scanning the bin on this type opens a multi-select of the bin's stock.
            await app.ScanBin(vm, "EX-01");

            // the bin's stock to choose from: both articles are taken
            var choice = (ArtikelMultiSelectViewModel)(await app.WaitFor<ArtikelMultiSelectPage>()).BindingContext;
            // Sorted, so the check does not depend on the list's order.
            Assert.Equal(new[] { ("EX-1", 10m), ("EX-2", 20m) }, choice.ArtikelnShowList.Select(a => (a.Item.Artikelnummer, a.Item.Bestand)).OrderBy(a => a));
            await choice.SelectAllCommand.ExecuteAsync();
            await choice.SubmitCommand.ExecuteAsync();
            await app.WaitFor<ErfassungPositionenPage>();
            await Task.Delay(1000);

            // one after the other: the first article is on the page, the second follows the first's quantity
            var captured = new System.Collections.Generic.List<string>();
            // Each quantity saves one position and brings the next chosen article onto the page,
            // so the article is read before it is entered.
            foreach (var menge in new[] { "97", "98" })
            {
                captured.Add(vm.MdeBelegPosition.Artikelnummer);
                await app.EnterMenge(vm, menge);
            }
            await app.SaveAndConfirm(vm);

            Assert.Equal(new[] { "EX-1", "EX-2" }, captured);
            using var server = app.Server();
            var pos = server.Query<(string, decimal, long)>("select p.Artikelnummer, p.Menge, p.LagerPlatzID from abaMdeBelegePositionen p join abaMdeBelege b on b.MdeBelID = p.MdeBelID and b.MachineID = p.MachineID "
                + "where b.MdeBelegkennzeichen = 'EXM' and p.MachineID = 'HEADLESS-01' order by p.Artikelnummer");
            // Both positions were booked on the scanned bin, server ID 6101.
            Assert.Equal(new[] { ("EX-1", 97m, 6101L), ("EX-2", 98m, 6101L) }, pos);
        }
}
}
