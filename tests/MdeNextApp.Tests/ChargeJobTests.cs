/*
 * Drives the capture of batches, serial numbers, pallets, colli and load carriers on the started
 * app, then checks the reference tables on the server. Each test opens a document type through the
 * fixture and enters bin, article and quantity. It then works the pages the type pushes for that
 * article, returns to the capture page and saves through Save. The server queries join each
 * reference table to its position on MachineID, MdeBelID and MdeBelPosID. Fixed delays give pages
 * loaded in the background time to fill before their commands run.
 */
using System;
using Xamarin.CommunityToolkit.Extensions;
using Xamarin.Forms;

namespace MdeNextApp.Tests
{
    /// <summary>Batch, serial-number, pallet, colli and load-carrier capture as a person drives them on the started app.</summary>
    [Collection("app")]
    public class ChargeJobTests(AppFixture app)
    {
        // Back on the capture page from the position's own pages, then saved.
        async Task Save(PositionErfassungViewModel vm)
        {
            // Waits until the capture page is on top again, then pauses 1 s before saving, since
            // the save runs against the position the page has just taken back.
            await app.WaitFor<ErfassungPositionenPage>();
            await Task.Delay(1000);
            await app.SaveAndConfirm(vm);
        }

        // The analysis page: one value typed into its (only) field, then confirmed.
        async Task EnterAnalysis(string value)
        {
            // The analysis page is expected to show exactly one entry field; Single throws
            // otherwise.
            var page = await app.WaitFor<ChargenAnalysenPage>();
            var entry = page.FindByName<StackLayout>("UserStack").Children.OfType<belnetor.Mde.Next.Controls.IconedEntry>().Single();
            entry.Text = value;
            // Executed without awaiting; callers wait for the next page instead.
            page.SubmitCommand.Execute(null);
        }

        [Fact]
        public async Task BatchCaptureBooksAnExistingAndANewBatchWithAnalyses()
        {
            // wait: 0, because the batch page follows the quantity instead of the capture page
            // returning.
            var vm = await app.OpenCapture("SUBCH");
            await app.EnterPosition(vm, "SUB-01", "SUB-CH", "5", wait: 0);

            // This view model is kept and used again after each sub-page closes, so its batch list
            // and remaining quantity carry across.
            var chargen = (ChargeBestandViewModel)(await app.WaitFor<ChargenPage>()).BindingContext;
            // existing batch SUB-C1: 3 pieces, analysis 11,5
            var existing = chargen.ChargeBestands.Single(c => c.Charge.Charge == "SUB-C1");
            // Opens the page of that one batch, as a tap on its row would.
            existing.SwithViewCommand.Execute(null);
            var charge = (ChargeBestandItemViewModel)(await app.WaitFor<ChargePage>()).BindingContext;
            // The quantity is set as typed text, then confirmed.
            charge.MengeShown = "3";
            charge.SetMengeCommand.Execute(null);
            // Typed with a decimal comma, as entered on the device; the server stores it as 11.5.
            await EnterAnalysis("11,5");
            await app.WaitFor<ChargenPage>();
            // a new batch SUB-C2 with the rest, 2 pieces, analysis 13
            chargen.ChargeFilter = "SUB-C2";
            chargen.AddChargeCommand.Execute(null);
            var neu = (ChargeNewViewModel)(await app.WaitFor<NewChargePage>()).BindingContext;
            // The new batch is prefilled with the rest of the position: 5 − 3 = 2.
            Assert.Equal(2m, neu.Menge);
            neu.Verfallsdatum = new DateTime(2027, 9, 30);   // the best-before date the new batch asks for
            neu.SubmitCommand.Execute(null);
            await EnterAnalysis("13");
            await app.WaitFor<ChargenPage>();
            // A short pause lets the batch list take the new batch before the list is submitted.
            await Task.Delay(300);
            chargen.SubmitCommand.Execute(null);
            await Save(vm);

            using var server = app.Server();
            // A left join, so a batch without analyses would still give a row and fail the count
            // below.
            var rows = server.Query("select c.Charge, c.Menge, c.Verfallsdatum, a.MerkmalID, a.IstwertNum from abaMdeBelegePositionenReferenzCh c "
                + "join abaMdeBelegePositionen p on p.MachineID = c.MachineID and p.MdeBelID = c.MdeBelID and p.MdeBelPosID = c.MdeBelPosID "
                + "left join abaMdeBelegePositionenReferenzChAnalysen a on a.MachineID = c.MachineID and a.MdeBelID = c.MdeBelID and a.MdeBelPosID = c.MdeBelPosID and a.MdeBelPosChID = c.MdeBelPosChID "
                + "where p.Artikelnummer = 'SUB-CH' order by c.Charge").ToList();
            // The failure message is the fixture's Shown text, to tell what the app showed when
            // the count differs.
            Assert.True(rows.Count == 2, AppFixture.Shown);
            // Rows are ordered by batch, so SUB-C1 comes first with its analysis under feature
            // 901.
            Assert.Equal(("SUB-C1", 3m, 901L, 11.5m), ((string)rows[0].Charge, (decimal)rows[0].Menge, (long)rows[0].MerkmalID, (decimal)rows[0].IstwertNum));
            // The new batch carries the best-before date entered on its page.
            Assert.Equal(("SUB-C2", 2m, new DateTime(2027, 9, 30), 13m), ((string)rows[1].Charge, (decimal)rows[1].Menge, (DateTime)rows[1].Verfallsdatum, (decimal)rows[1].IstwertNum));
        }

        [Fact]
        public async Task CheckedAnalysisKeepsItsValueWhenTheFirstSubmitIsRefused()
        {
            var vm = await app.OpenCapture("SUBCH");
            // Article SUB-CB, 2 pieces, all taken from batch SUB-C3 below.
            await app.EnterPosition(vm, "SUB-01", "SUB-CB", "2", wait: 0);
            var chargen = (ChargeBestandViewModel)(await app.WaitFor<ChargenPage>()).BindingContext;
            chargen.ChargeBestands.Single(c => c.Charge.Charge == "SUB-C3").SwithViewCommand.Execute(null);
            var charge = (ChargeBestandItemViewModel)(await app.WaitFor<ChargePage>()).BindingContext;
            charge.MengeShown = "2";
            charge.SetMengeCommand.Execute(null);
            // the box is checked and the required number left empty: refused; the number typed, submitted again
            var page = await app.WaitFor<ChargenAnalysenPage>();
            var fields = page.FindByName<StackLayout>("UserStack").Children;
            fields.OfType<belnetor.Mde.Next.Controls.IconedCheckBox>().Single().Checked = true;
            // Awaited through AsyncCommand, so the refused submit has finished before the top page
            // is checked.
            await ((MvvmHelpers.Commands.AsyncCommand)page.SubmitCommand).ExecuteAsync();
            // Still on the analysis page, so the submit was refused.
            Assert.IsType<ChargenAnalysenPage>(app.Top);
            fields.OfType<belnetor.Mde.Next.Controls.IconedEntry>().Single().Text = "4";
            page.SubmitCommand.Execute(null);
            await app.WaitFor<ChargenPage>();
            await Task.Delay(300);
            chargen.SubmitCommand.Execute(null);
            await Save(vm);

            using var server = app.Server();
            // Ordered by MerkmalID; the expected order puts the check box's value before the
            // number.
            var werte = server.Query<decimal>("select a.IstwertNum from abaMdeBelegePositionenReferenzChAnalysen a join abaMdeBelegePositionen p on p.MachineID = a.MachineID "
                + "and p.MdeBelID = a.MdeBelID and p.MdeBelPosID = a.MdeBelPosID where p.Artikelnummer = 'SUB-CB' order by a.MerkmalID").ToList();
            Assert.Equal(new[] { -1m, 4m }, werte);   // checked is stored as -1
        }

        [Fact]
        public async Task SerialCaptureRefusesASerialInStockAndBooksNewOnes()
        {
            var vm = await app.OpenCapture("SUBSN");
            await app.EnterPosition(vm, "SUB-01", "SUB-SN", "2", wait: 0);

            var sn = (SeriennummernViewModel)(await app.WaitFor<SeriennummerPage>()).BindingContext;
            await Task.Delay(300);
            // SUB-S0 is listed among the serial numbers already in stock.
            Assert.Contains("SUB-S0", sn.SeriennummerBestandsGroups.SelectMany(g => g).Select(s => s.Seriennummer));
            // Only messages added after this count are searched, so earlier tests' messages don't
            // match.
            var before = VisualElementExtension.Messages.Count;
            sn.SeriennummerFilter = "SUB-S0";   // already in stock: refused for putting away
            sn.AddSeriennummerCommand.Execute(null);
            await Task.Delay(500);
            // No serial was captured: the first captured group is still empty.
            Assert.Empty(sn.ErfasstSeriennummernGroup[0]);
            Assert.Contains(VisualElementExtension.Messages.Skip(before), m => m.Text.Contains("SUB-S0"));
            sn.SeriennummerFilter = "SUB-S1;SUB-S2";   // two serials in one scan
            sn.AddSeriennummerCommand.Execute(null);
            await Task.Delay(500);
            // Two serials for a quantity of 2 leave nothing to capture.
            Assert.Equal(0m, sn.RestMenge);
            sn.SubmitCommand.Execute(null);
            await Save(vm);

            using var server = app.Server();
            var serials = server.Query<string>("select s.Seriennummer from abaMdeBelegePositionenReferenzSn s join abaMdeBelegePositionen p "
                + "on p.MachineID = s.MachineID and p.MdeBelID = s.MdeBelID and p.MdeBelPosID = s.MdeBelPosID where p.Artikelnummer = 'SUB-SN' order by 1");
            // Only the two new serials were stored; the refused SUB-S0 is absent.
            Assert.Equal(new[] { "SUB-S1", "SUB-S2" }, serials);
        }

        [Fact]
        public async Task PalletCaptureTakesTheChosenPalletOutOfAPalletInPallet()
        {
            var vm = await app.OpenCapture("SUBPAL");
            await app.EnterBin(vm, "SUB-01");
            await app.EnterArticle(vm, "00340000000000000900", wait: 0);   // SSCC of the master pallet

            var select = (PaletteSelectViewModel)(await app.WaitFor<PaletteSelectPage>()).BindingContext;
            // Of the pallets inside the master, the one with SSCC ending 901 and article SUB-PA is
            // chosen.
            select.SelectedObject = select.PalettenShowList.Single(p => p.VeNummer == "340000000000000901" && p.Artikelnummer == "SUB-PA");
            select.ItemSelectedCommand.Execute(null);
            select.SubmitCommand.Execute(null);
            await Save(vm);

            using var server = app.Server();
            // the chosen pallet's position and a header for the pallet it came in, both scanned with the master's NVE
            var pal = server.Query("select p.Artikelnummer, p.Menge, r.Versandeinheit, r.GescanntMitVersandeinheit from abaMdeBelegePositionen p join abaMdeBelegePositionenReferenzPal r "
                + "on r.MachineID = p.MachineID and r.MdeBelID = p.MdeBelID and r.MdeBelPosID = p.MdeBelPosID where r.GescanntMitVersandeinheit = 340000000000000900 order by p.MdeBelPosID").ToList();
            Assert.True(pal.Count == 2, AppFixture.Shown);
            // The chosen pallet: 6 pieces of SUB-PA, booked under its own SSCC.
            Assert.Equal(("SUB-PA", 6m, 340000000000000901L), ((string)pal[0].Artikelnummer, (decimal)pal[0].Menge, (long)pal[0].Versandeinheit));
            // The header row has no article and carries the master pallet's own SSCC.
            Assert.Equal((null, 340000000000000900L), ((string)pal[1].Artikelnummer, (long)pal[1].Versandeinheit));
        }

        [Fact]
        public async Task ColliCaptureWeighsEachPackageAndAsksThePositionsLoadCarrier()
        {
            var vm = await app.OpenCapture("SUBCO");
            await app.EnterPosition(vm, "SUB-01", "SUB-CO", "9,5", wait: 0);   // the quantity typed is the first package's weight

            var colli = (ErfassungColliListViewModel)(await app.WaitFor<ErfassungColliPage>()).BindingContext;
            await Task.Delay(300);
            // The second package's weight, typed with a decimal comma and submitted as its own
            // package.
            colli.UserInput = "10,25";
            colli.SubmitUserInputCommand.Execute(null);
            await Task.Delay(500);
            // One package from the quantity field and one from the input.
            Assert.Equal(2, colli.Collies.Count);
            colli.SubmitCommand.Execute(null);

            var lt = (LadungstraegerListViewModel)(await app.WaitFor<ErfassungLadungstraegerPage>()).BindingContext;
            foreach (var count in new[] { 1, 2 })   // the carrier scanned again: its count corrected from 1 to 2
            {
                lt.UserInput = "EUR";
                lt.SubmitUserInputCommand.Execute(null);
                // The carrier count is asked in a popup; this polls up to 50 × 100 ms until that
                // popup is on top of the popup stack.
                for (var i = 0; i < 50 && !(Rg.Plugins.Popup.Services.PopupNavigation.Instance.PopupStack.LastOrDefault() is UserInputPopUpPage); i++) await Task.Delay(100);
                var anzahl = (UserInputPopUpPage)Rg.Plugins.Popup.Services.PopupNavigation.Instance.PopupStack.Last();
                // First pass 1, second pass 2, on the same carrier.
                anzahl.Anzahl = count;
                anzahl.OKCommand.Execute(null);
                await Task.Delay(500);
            }
            lt.SubmitCommand.Execute(null);
            await Save(vm);

            using var server = app.Server();
            var pos = server.QuerySingle("select MdeBelID, MdeBelPosID, MengeBasis from abaMdeBelegePositionen where Artikelnummer = 'SUB-CO'");
            var weights = server.Query<decimal>("select Menge from abaMdeBelegePositionenReferenzCollis where MdeBelID = @MdeBelID and MdeBelPosID = @MdeBelPosID order by Menge", new { pos.MdeBelID, pos.MdeBelPosID });
            var carrier = server.QuerySingle("select Ladungstraeger, Anzahl from abaMdeBelegePositionenLadungstraeger where MdeBelID = @MdeBelID and MdeBelPosID = @MdeBelPosID", new { pos.MdeBelID, pos.MdeBelPosID });
            Assert.Equal(new[] { 9.5m, 10.25m }, weights);
            // The position's base quantity is the sum of the package weights: 9.5 + 10.25 = 19.75.
            Assert.Equal(19.75m, (decimal)pos.MengeBasis);
            // One carrier row with count 2: the second scan changed the count instead of adding a
            // row.
            Assert.Equal(("EUR", 2L), ((string)carrier.Ladungstraeger, (long)carrier.Anzahl));
        }

        [Fact]
        public async Task BinPalletsOfAnArticleArePickedOnTheMultiSelectPage()
        {
            var vm = await app.OpenCapture("SUBPM");
            // Scanning the bin on this type opens the list of articles stocked there.
            await app.ScanBin(vm, "SUB-01");
            // the articles on the bin: SUB-PB
            await app.Pick<ArtikelBestandItem>(a => a.Artikelnummer == "SUB-PB");
            // its two pallets there: both taken
            var multi = (PalettenMultiSelectViewModel)(await app.WaitFor<PalettenMultiSelectPage>()).BindingContext;
            // Each row is selected and confirmed in turn, as a tap on every row; the loop walks a
            // copy of the list.
            foreach (var row in multi.PalettenShowList.ToList())
            {
                multi.SelectedObject = row;
                multi.ItemSelectedCommand.Execute(null);
            }
            // Awaited, so the pallets are on the position before Save waits for the capture page.
            await multi.SubmitCommand.ExecuteAsync();
            await Save(vm);

            using var server = app.Server();
            var pals = server.Query<long>("select r.Versandeinheit from abaMdeBelegePositionen p join abaMdeBelegePositionenReferenzPal r on r.MachineID = p.MachineID "
                + "and r.MdeBelID = p.MdeBelID and r.MdeBelPosID = p.MdeBelPosID join abaMdeBelege b on b.MachineID = p.MachineID and b.MdeBelID = p.MdeBelID "
                + "where b.MdeBelegkennzeichen = 'SUBPM' and p.Artikelnummer = 'SUB-PB' order by 1");
            // Both pallets of SUB-PB on the bin were booked, by SSCC.
            Assert.Equal(new[] { 340000000000000911L, 340000000000000912L }, pals);
        }
    }
}
