/*
 * Drives the app's jobs on the started app from the shared "app" collection fixture and checks
 * each result in the device's SQLite database or the server database. Most tests wait for pages
 * through the fixture and run their view-model commands as a person would. Captured positions are
 * found again by the SavedPositions query, which filters on machine and quantity, so each test
 * captures its own quantity (3, 7). Some tests build builders, calculators or validators directly,
 * without the UI. The fixture's Online flag is shared state: the offline test restores it in a
 * finally block.
 */
using System;
using System.Collections;
using belnetor.Extensions.Data;
using belnetor.Extensions.Data.FromSage;
using Xamarin.Forms;
using belnetor.Mde.Next;
using belnetor.Mde.Next.Builders;
using belnetor.Mde.Next.Data.Services;
using belnetor.Mde.Next.Validators;
using Microsoft.Extensions.DependencyInjection;

namespace MdeNextApp.Tests
{
    /// <summary>The app's jobs as a person drives them on the started app, against the started server.</summary>
    [Collection("app")]
    public class AppJobTests(AppFixture app)
    {
        /// <summary>
        /// Resolved from the app's service provider on every access, so it reads the settings left
        /// by the fixture's login.
        /// </summary>
        static ISettingsService SettingsService => Startup.ServiceProvider.GetService<ISettingsService>();

        [Fact]
        public void DeviceSetupChoosesTheConnectionAndDownloadsItsDatabase()
        {
            // The fixture's device setup must already have chosen this connection; reading the
            // user's password from the SQLite database under it shows that the database was
            // downloaded.
            Assert.Equal("belnetor_1", app.Settings.SelectedConnection.Name);
            using var local = app.Settings.SelectedConnection.GetDbConnection(DatabaseEngine.SQLite);
            Assert.Equal("geheim", local.QuerySingle<string>("select Password from abaMdeUser where UserName = 'mde1'"));
        }

        [Fact]
        public async Task LoginOpensTheUsersDocumentTypes()
        {
            Assert.Equal("mde1", SettingsService.MdeUser.UserName);
            Assert.Equal("AP1", SettingsService.MdeUser.Arbeitsplatz);
            var types = await app.WaitFor<BelegartPage>();
            // ItemsSource is a non-generic IEnumerable, so it is cast row by row; any row that is
            // not a BelegartViewItem makes Cast throw.
            var items = ((IEnumerable)types.FindByName<ListView>("ListBelegart").ItemsSource).Cast<BelegartViewItem>();
            var kennzeichen = items.Select(i => i.Belegart.Kennzeichen).ToList();
            Assert.Contains("UM", kennzeichen);
            Assert.Contains("WE", kennzeichen);
            Assert.DoesNotContain("PPSF", kennzeichen);   // forbidden to mde1 at AP1 (SecurityLevel 2)
        }

        // One stock-movement capture as a person works the page: bin (confirmed in the list the app opens), article, quantity, save.
        async Task CaptureUM(string bin, string article, string menge)
        {
            // Callers pass a quantity no other test uses, so SavedPositions finds exactly this
            // capture on the server.
            await app.OpenBelegart("UM");
            await app.SaveAndConfirm(await app.CapturePosition(bin, article, menge));
        }

        System.Data.IDbConnection Server() => app.Server();
        /// <summary>
        /// Joins each position to its document on both MdeBelID and MachineID, since document IDs
        /// are only unique per machine. The quantity is the only per-test key, so a second position
        /// with the same quantity would make QuerySingle throw.
        /// </summary>
        const string SavedPositions = "select p.Artikelnummer, p.Menge, p.LagerPlatzID, b.MdeBelegkennzeichen, b.Bearbeiter from abaMdeBelegePositionen p "
            + "join abaMdeBelege b on b.MdeBelID = p.MdeBelID and b.MachineID = p.MachineID where p.MachineID = 'HEADLESS-01' and p.Menge = @menge";

        // The builders' own target-document pick (RequestZiellisteId), reached through a derived builder.
        sealed class LagerZielliste(INavigation nav, MdeBelegartenItem art) : MdeBelegBuilderLager(nav, art) { public Task<bool> Pick() => RequestZiellisteId(); }
        /// <summary>
        /// The same pick on the special-document builder; both are driven one after the other in
        /// the loop below.
        /// </summary>
        sealed class SonderZielliste(INavigation nav, MdeBelegartenItem art) : MdeBelegBuilderSonder(nav, art) { public Task<bool> Pick() => RequestZiellisteId(); }

        [Fact]
        public async Task TargetDocumentListClosedWithBackPicksNothing()
        {
            var types = await app.WaitFor<BelegartPage>();
            // Single throws if the document type UM is missing from the list or listed twice.
            var um = ((IEnumerable)types.FindByName<ListView>("ListBelegart").ItemsSource).Cast<BelegartViewItem>().Single(i => i.Belegart.Kennzeichen == "UM").Belegart;
            // Each pick is started without awaiting, because its task only ends once the selection
            // page it pushes is closed.
            foreach (var pick in new Func<Task<bool>>[] { new LagerZielliste(types.Navigation, um).Pick, new SonderZielliste(types.Navigation, um).Pick })
            {
                // The task is held unawaited; awaiting it here would block, since nothing would
                // ever close the selection page.
                var picked = pick();
                (await app.WaitFor<SearchableSelectItemPage>()).SendBackButtonPressed();
                // Closing the list with back completes the pick with false, meaning no target
                // document was chosen.
                Assert.False(await picked);
                // Waiting for the document-type page again makes sure the list has been popped
                // before the second builder pushes its own.
                await app.WaitFor<BelegartPage>();
            }
        }

        [Fact]
        public async Task StockMovementCapturesAPositionAndSavesItOnTheServer()
        {
            // Bin HL-01, article A-100, quantity 3, all entered as typed on the capture page.
            await CaptureUM("HL-01", "A-100", "3");

            using var server = Server();
            var pos = server.QuerySingle(SavedPositions, new { menge = 3 });
            // The bin is checked by its server ID (10), and Bearbeiter is the user logged in by
            // the fixture.
            Assert.Equal(("A-100", 3m, 10L, "UM", "mde1"), ((string)pos.Artikelnummer, (decimal)pos.Menge, (long)pos.LagerPlatzID, (string)pos.MdeBelegkennzeichen, (string)pos.Bearbeiter));
        }

        [Fact]
        public async Task OfflineCaptureIsKeptOnTheDeviceAndUploadedBySync()
        {
            // With Online off, the save stays on the device. The finally block restores it, so
            // later tests in the shared collection run online even when an assertion here fails.
            app.Settings.Online = false;
            try
            {
                await CaptureUM("HL-02", "A-100", "7");
                // The position is in the device's own database.
                using (var local = app.Settings.SelectedConnection.GetDbConnection(DatabaseEngine.SQLite))
                    Assert.Equal(7m, local.QuerySingle<decimal>("select Menge from abaMdeBelegePositionen where Menge = 7"));
                // The server does not have it yet.
                using (var server = Server())
                    Assert.Empty(server.Query(SavedPositions, new { menge = 7 }));
            }
            finally { app.Settings.Online = true; }

            ((MainFlyoutPage)app.App.MainPage).MenuPage.Sync.SendClicked();
            // Sync runs asynchronously after the click. The loop polls up to 100 times at 100 ms
            // (about 10 s); if the row is still missing, the QuerySingle below fails.
            for (var i = 0; i < 100 && !Server().Query(SavedPositions, new { menge = 7 }).Any(); i++)
                await Task.Delay(100);
            var pos = Server().QuerySingle(SavedPositions, new { menge = 7 });
            // Bin HL-02 arrives as server ID 11, so the upload also resolved the bin.
            Assert.Equal(("A-100", 11L, "UM"), ((string)pos.Artikelnummer, (long)pos.LagerPlatzID, (string)pos.MdeBelegkennzeichen));
        }

        [Fact]
        public async Task SyncRequestedWhileOneRunsIsRefusedUntilItEnds()
        {
            // A separate service instance, built with a null argument, so its three calls do not
            // meet the app's own sync.
            var sync = new belnetor.Mde.Next.Services.DbSyncService(null);
            var first = sync.SynchDatabase();
            await sync.SynchDatabase();   // refused: the first still runs
            var third = sync.SynchDatabase();
            // Read before the first sync is awaited: true means the third call returned without
            // waiting for any work.
            var thirdRefused = third.IsCompleted;
            await first;
            await third;
            Assert.True(thirdRefused);
        }

        [Fact]
        public async Task StockInquiryShowsTheArticlesStockPerBin()
        {
            var flyout = (MainFlyoutPage)app.App.MainPage;
            // Opens stock inquiry as the flyout menu entry does.
            await flyout.AuskunftBestand_ClickedAsync();
            var vm = (AuskunftBestandViewModel)(await app.WaitFor<AuskunftBestandPage>()).BindingContext;
            // Both properties are set, as a scan would fill them, before the article is submitted.
            vm.Artikelnummer = vm.ArtikelnummerScanned = "A-100";
            await vm.SubmitArtikelCommand.ExecuteAsync();
            var details = await app.WaitFor<BelegPositiondetailsPage>();
            details.CurrentPage = details.Children.Single(c => c.Title == "Lagerbestand");   // the stock tab, as a tap on it
            var list = details.FindByName<ListView>("ListLagerbestand");
            // The list is filled asynchronously once the tab is current; this polls up to 50 × 100
            // ms.
            for (var i = 0; i < 50 && list.ItemsSource == null; i++) await Task.Delay(100);
            object Get(object item, string name) => item.GetType().GetProperty(name).GetValue(item);   // the row view model is internal
            // Keyed by the bin's short name; ToDictionary throws if a bin appears twice.
            var stock = ((IEnumerable)list.ItemsSource).Cast<object>().ToDictionary(b => (string)Get(b, "Kurzbezeichnung"), b => (decimal)Get(b, "Bestand"));
            // Both pages are popped before the asserts, so a failing assert still leaves the app
            // back on the page the test started from.
            await details.Navigation.PopAsync();
            await app.Top.Navigation.PopAsync();

            Assert.Equal(40m, stock["HL-01"]);
            Assert.Equal(17m, stock["HL-02"]);   // 7 loose + 8 of batch C-1 + 2 with serial numbers
        }

        [Fact]
        public void ColliCountRoundsPartPackagesUp()
        {
            // 12 pieces a carton (the sales unit); the article names the sales unit as its colli kind
            var artikel = new ArtikelItem { Artikelnummer = "A-100", Basismengeneinheit = "Stk", Verkaufsmengeneinheit = "Krt", UmrechnungsfaktorVK = 12 };
            // The user-defined field names the sales unit as the colli kind, so packages are
            // counted in cartons of 12.
            artikel.UserDefinedFields.Add(new UserDefinedField { Field = "USER_MengeArtColli", Type = UserDefinedFieldTypEnum.Short, Value = (short)ArtikelMengenart.Verkauf });
            var pos = new MdeBelegPosition { ArtikelItem = artikel };
            // The calculator gets a null first argument; only the position and its article are
            // used here.
            var colli = new MengenCalculatorColli(null, pos);

            // 25 pieces ÷ 12 = 2.08 cartons, rounded up to 3 packages.
            Assert.Equal(3, colli.GetAnzahlCollies(25, ArtikelMengenart.Basis));
            // GetMenge turns the same 25 pieces into 3 cartons.
            Assert.Equal(3m, colli.GetMenge(25));
            // Two colli references make 2 × 12 = 24 pieces in the base unit.
            Assert.Equal(24m, colli.GetMengeBasis(new[] { new MdeBelegPositionReferenzColli(), new MdeBelegPositionReferenzColli() }));
        }

        [Fact]
        public void ColliCountOfTwoAndAHalfPackagesIsThree()
        {
            // 10 pieces a carton: 25 pieces are 2.5 cartons, three packages
            var artikel = new ArtikelItem { Artikelnummer = "A-100", Basismengeneinheit = "Stk", Verkaufsmengeneinheit = "Krt", UmrechnungsfaktorVK = 10 };
            artikel.UserDefinedFields.Add(new UserDefinedField { Field = "USER_MengeArtColli", Type = UserDefinedFieldTypEnum.Short, Value = (short)ArtikelMengenart.Verkauf });
            var colli = new MengenCalculatorColli(null, new MdeBelegPosition { ArtikelItem = artikel });

            // 25 ÷ 10 = 2.5 cartons; the part package counts, giving 3.
            Assert.Equal(3m, colli.GetMenge(25));
        }

        [Fact]
        public void BuilderFactoryDispatchesOnTheDocumentTypesFlags()
        {
            // the factory is internal to the app: called as the document-type page calls it
            var factory = typeof(MdeBelegBuilderBase).Assembly.GetType("belnetor.Mde.Next.Builders.MdeBuilderFactory").GetMethod("GetMdeBuilder");
            // Each call builds a fresh document type with only the flags set by the lambda.
            MdeBelegBuilderBase Build(Action<MdeBelegartenItem> set)
            {
                var belegart = new MdeBelegartenItem { Kennzeichen = "T", Bezeichnung = "Test" };
                set(belegart);
                // The method is static, so the target is null. The catch unwraps the reflection
                // wrapper so Assert.Throws sees the factory's own exception.
                try { return (MdeBelegBuilderBase)factory.Invoke(null, new object[] { app.Top.Navigation, belegart }); }
                catch (System.Reflection.TargetInvocationException e) { throw e.InnerException; }
            }

            // A time-capture mode of -3 gives the time-batch builder even with IstPPSBool set, and
            // PPS with a stock movement gives the PPS builder rather than the stock one.
            Assert.IsType<MdeBuilderPpsZeitBatch>(Build(b => { b.ZeiterfassungModus = -3; b.IstPPSBool = true; }));
            Assert.IsType<MdeBelegBuilderPps>(Build(b => { b.IstPPSBool = true; b.IstLagerbewegungBool = true; }));
            // Inventory wins over a plain stock movement, which gives the stock builder only when
            // it is alone.
            Assert.IsType<MdeBelegBuilderInventur>(Build(b => { b.IstLagerbewegungBool = true; b.IstInventurBool = true; }));
            Assert.IsType<MdeBelegBuilderLager>(Build(b => b.IstLagerbewegungBool = true));
            // IstEKBeleg -1 with the special flag gives the Abf builder.
            Assert.IsType<MdeBelegBuilderAbf>(Build(b => { b.IstEKBeleg = -1; b.IstSonderBelegBool = true; }));
            // With no flags set, no builder matches and the factory throws.
            Assert.Throws<NotImplementedException>(() => Build(b => { }));
        }

        [Fact]
        public async Task ZeroQuantityIsWarnedOrRefusedAsTheDocumentTypeSays()
        {
            // A base builder with a bare document type, so property 10025 starts unset.
            var builder = new MdeBelegBuilderBase(app.Top.Navigation, new MdeBelegartenItem { Kennzeichen = "T" });
            var validator = new MengeInputZeroValidator();

            // Without property 10025, a zero quantity passes. Setting it to "1" makes zero a
            // warning, "2" makes it an error, and a quantity of 5 passes even then.
            Assert.Equal(ValidationMessageType.Valid, (await validator.ValidateAsync(builder, 0m)).Type);
            builder.MdeBelegart.Eigenschaften[10025] = "1";
            Assert.Equal(ValidationMessageType.Warning, (await validator.ValidateAsync(builder, 0m)).Type);
            builder.MdeBelegart.Eigenschaften[10025] = "2";
            Assert.Equal(ValidationMessageType.Error, (await validator.ValidateAsync(builder, 0m)).Type);
            Assert.Equal(ValidationMessageType.Valid, (await validator.ValidateAsync(builder, 5m)).Type);
        }
    }
}
