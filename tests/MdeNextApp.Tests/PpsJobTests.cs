/*
 * Drives production feedback on the running app against the running server, moving the worker to
 * workstation PPS1 before each workflow and back to AP1 afterwards, so the other jobs of the "app"
 * collection still start at AP1. OpenPps keeps the document-type page it started from in started,
 * and Finished waits until the areas have replaced that page with a new one, so Finished belongs
 * after OpenPps in the same test. Each workflow test then reads what was saved from the server,
 * using the shared Saved query filtered by document code. The last test checks the open-quantity
 * validator on its own, with a builder made in memory.
 */
using System.Collections;
using belnetor.Mde.Next.Builders;
using belnetor.Mde.Next.Validators;
using Xamarin.Forms;

namespace MdeNextApp.Tests
{
    /// <summary>Production feedback (APP-09) on the started app against the started server: order 9201 of seed-pps.sql.</summary>
    [Collection("app")]
    public class PpsJobTests(AppFixture app)
    {
        /// <summary>
        /// Set by OpenPps and read by Finished and by the refusal test; pages are compared by
        /// reference, so it must be the very page object the workflow started from.
        /// </summary>
        BelegartPage started;

        // The worker moves to a workstation (menu), then back to the document areas, which open its document types anew.
        async Task AtWorkstation(string arbeitsplatz)
        {
            var types = await app.WaitFor<BelegartPage>();
            // The workstation change is started but not awaited yet, so the test can make the pick
            // on the list it opens; it is awaited only after the pick.
            var choose = ((MainFlyoutPage)app.App.MainPage).ChangeArbeitsplatz_ClickedAsync();
            await app.Pick<MdeArbeitsplatzItem>(a => a.Arbeitsplatz == arbeitsplatz);
            await choose;
            // The old type page is popped here, so that Reopened can wait for a new instance.
            await types.Navigation.PopAsync();
            await Reopened(types);
        }

        // The document-type page opened anew by the document areas (after a workflow closed it, or after a change of workstation).
        async Task Reopened(BelegartPage old)
        {
            // Polls up to 100 times at 100 ms, about 10 seconds, until the top page is a
            // BelegartPage other than old. If the wait runs out, the assert below fails the test.
            for (var i = 0; i < 100 && (app.Top == old || !(app.Top is BelegartPage)); i++)
                await Task.Delay(100);
            Assert.True(app.Top is BelegartPage && app.Top != old);
        }

        // Opens a production document type at the production workstation.
        async Task<FaViewModel> OpenPps(string kennzeichen)
        {
            await AtWorkstation("PPS1");
            started = await app.WaitFor<BelegartPage>();
            await app.OpenBelegart(kennzeichen);
            return (FaViewModel)(await app.WaitFor<FaSelectPage>()).BindingContext;
        }

        // A finished workflow closes the document-type page it was started from; the areas open it anew.
        Task Finished() => Reopened(started);

        // Back at AP1, where the other jobs run.
        Task Back() => AtWorkstation("AP1");

        const string Saved = "select b.FaBelID, b.MdeBelegkennzeichen, p.Artikelnummer, p.Menge, p.LagerPlatzID from abaMdeBelegePositionen p "
            + "join abaMdeBelege b on b.MdeBelID = p.MdeBelID and b.MachineID = p.MachineID where b.MdeBelegkennzeichen = @kz";

        [Fact]
        public async Task OutputIsReportedAgainstTheOrderSavedOnTheServerAndTheNextDocumentKeepsTheOrder()
        {
            var fa = await OpenPps("PPSF");
            fa.SelectFaBelegCommand.Execute(null);   // the order list (search icon), narrowed to the typed number
            var list = (SelectItemBaseViewModel<FaBelegItem>)(await app.WaitFor<SearchableSelectItemPage>()).BindingContext;
            // Gives the order list time to load before the filter is set; SubmitCommand then
            // submits the choice narrowed to 9201.
            await Task.Delay(300);
            list.Filter = "9201";
            list.SubmitCommand.Execute(null);
            await app.WaitFor<FaSelectPage>();
            await Task.Delay(500);
            Assert.Equal("15 Stk", fa.MengeToProduceRest);
            await fa.ApplyFaBelegCommand.ExecuteAsync();

            var vm = await app.CapturePosition("PPS-01", "PPS-F1", "4");
            await app.SaveBeleg(vm);
            await Task.Delay(1000);
            // the type keeps the order (MultiBelegModus 2): the next document opens on 9201 at once
            var next = app.Top;
            // Just after saving, the old capture page can still be on top. The loop waits up to 5
            // seconds for a capture page whose BindingContext is a new view model, not vm.
            for (var i = 0; i < 50 && !(next is ErfassungPositionenPage && next.BindingContext != vm); i++) { await Task.Delay(100); next = app.Top; }
            Assert.Equal("9201·FA Rahmen", ((PositionErfassungViewModel)next.BindingContext).TitleCaption2);
            next.SendBackButtonPressed();
            await Finished();
            await Back();

            using var server = app.Server();
            var pos = server.QuerySingle(Saved, new { kz = "PPSF" });
            // The bin is compared as the ID 9101 that the server row holds for PPS-01, not as its
            // short name.
            Assert.Equal((9201L, "PPS-F1", 4m, 9101L), ((long)pos.FaBelID, (string)pos.Artikelnummer, (decimal)pos.Menge, (long)pos.LagerPlatzID));
        }

        [Fact]
        public async Task MaterialIssueSuggestsTheOpenQuantityOfTheOrderPosition()
        {
            var fa = await OpenPps("PPSM");
            fa.FaBelId = "9201";
            await fa.SetFaBelegCommand.ExecuteAsync();
            await fa.ApplyFaBelegCommand.ExecuteAsync();

            var vm = await app.OpenCapture();
            await app.EnterBin(vm, "PPS-01");
            await app.EnterArticle(vm, "PPS-M1", wait: 1500);
            // Menge is read before EnterMenge, which is called without a quantity, so this is the
            // app's suggestion. The same 34 must then show up in the saved row.
            var suggested = vm.Menge;   // 40 to issue, 8 issued of which 2 reported as waste: 34 open
            await app.EnterMenge(vm);
            await app.SaveBeleg(vm);
            await Task.Delay(1000);
            await Finished();
            await Back();

            Assert.Equal("34", suggested);
            using var server = app.Server();
            var pos = server.QuerySingle(Saved, new { kz = "PPSM" });
            Assert.Equal((9201L, "PPS-M1", 34m), ((long)pos.FaBelID, (string)pos.Artikelnummer, (decimal)pos.Menge));
        }

        [Fact]
        public async Task OnlineProductionStartIsRecordedWithItsTargetBin()
        {
            var fa = await OpenPps("PPSO");
            fa.FaBelId = "9201";
            await fa.ApplyFaBelegCommand.ExecuteAsync();

            var vm = await app.OpenCapture();
            await app.EnterPosition(vm, "PPS-01", "PPS-M1", "2", wait: 1500);
            var start = (await app.WaitFor<ErfassungPositionenPage>()).FindByName<Button>("OnlineProduktionStartButton");
            // Visibility is taken while the material article PPS-M1 is entered, so the assert
            // below can show that only the production article offers the start.
            var shownForMaterial = start.IsVisible;
            await app.EnterArticle(vm, "PPS-F1", wait: 1500);   // the production article offers the start
            Assert.True(start.IsVisible && !shownForMaterial);
            start.Command.Execute(null);
            // Two bin lists open one after the other. Each is filtered to PPS-01 and submitted,
            // and the test waits for the capture page again before the second list.
            for (var i = 0; i < 2; i++)   // target bin of the article, then of the last position
            {
                var bins = (SelectItemBaseViewModel<LagerplaetzeItem>)(await app.WaitFor<SearchableSelectItemPage>()).BindingContext;
                await Task.Delay(300);
                bins.Filter = "PPS-01";
                bins.SubmitCommand.Execute(null);
                await app.WaitFor<ErfassungPositionenPage>();
            }
            await Task.Delay(1000);
            await app.SaveBeleg(vm);
            await Task.Delay(1000);
            await Finished();
            await Back();

            using var server = app.Server();
            var rows = server.Query("select p.PosType, p.Artikelnummer, p.LagerPlatzID from abaMdeBelegePositionen p join abaMdeBelege b on b.MdeBelID = p.MdeBelID "
                + "and b.MachineID = p.MachineID where b.MdeBelegkennzeichen = 'PPSO' and b.FaBelID = 9201 order by p.MdeBelPosID").Select(r => $"{r.PosType} {r.Artikelnummer} {r.LagerPlatzID}");
            // The interpolation turns an empty article number into two spaces, so the start
            // position (type 3001) reads "3001  9101", while the material position reads "1 PPS-M1
            // 9101".
            Assert.Equal(new[] { "1 PPS-M1 9101", "3001  9101" }, rows);
        }

        [Fact]
        public async Task AnOrderNotYetReleasedIsRefused()
        {
            var fa = await OpenPps("PPSF");
            fa.FaBelId = "9202";
            await fa.ApplyFaBelegCommand.ExecuteAsync();
            await Task.Delay(500);

            // A refused order leaves the order choice on top, yet FaBelegItem still holds 9202.
            var page = Assert.IsType<FaSelectPage>(app.Top);   // still choosing: the order is not taken
            Assert.Equal(9202, fa.FaBelegItem.BelId);
            page.SendBackButtonPressed();   // the order choice is given up
            await Task.Delay(500);
            // Giving up the choice returns to the same started page; no new one opens, so Back
            // follows without Finished.
            Assert.Same(started, app.Top);
            await Back();
        }

        [Fact]
        public async Task OutputAboveTheOrdersOpenQuantityIsWarnedOrRefusedAsTheDocumentTypeSays()
        {
            var builder = new MdeBelegBuilderBase(app.Top.Navigation, new MdeBelegartenItem { Kennzeichen = "T" })
            {
                // Order quantity 20 with 5 produced leaves 15 open, so 16 is one above it.
                FaBeleg = new FaBelegItem { Fertigungmenge = 20, Istmenge = 5 }
            };
            var validator = new PpsMengeGreaterThanRestFaValidator();

            // Without property 10003 the excess is not reported; "1" makes it a warning and "2" an
            // error. 15 equals the open quantity and passes even under "2".
            Assert.Equal(ValidationMessageType.None, (await validator.ValidateAsync(builder, 16m)).Type);
            builder.MdeBelegart.Eigenschaften[10003] = "1";
            Assert.Equal(ValidationMessageType.Warning, (await validator.ValidateAsync(builder, 16m)).Type);
            builder.MdeBelegart.Eigenschaften[10003] = "2";
            Assert.Equal(ValidationMessageType.Error, (await validator.ValidateAsync(builder, 16m)).Type);
            Assert.Equal(ValidationMessageType.None, (await validator.ValidateAsync(builder, 15m)).Type);
        }
    }
}
