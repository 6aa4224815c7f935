using belnetor.Mde.Next;

namespace MdeNextApp.Tests
{
    /// <summary>Time recording on production orders (document types ZT and ZTB of seed-zeit.sql), driven on the started app.</summary>
    [Collection("app")]
    public class ZeitJobTests(AppFixture app)
    {
        // The employee identifies at the start of each pass: types the staff number, as on the scanner.
        async Task LoginMitarbeiter(string nummer)
        {
            var vm = (MitarbeiterLoginViewModel)(await app.WaitFor<MitarbeiterLoginPage>()).BindingContext;
            vm.Nummer = nummer;
            await vm.InputMitarbeiterCommand.ExecuteAsync();
        }

        // One pass on order 7101 as the employee works it: the document type, the staff number, the order in the list, then the start or pause/end page.
        async Task<PpsZeiterfassungViewModel> OpenTimeOf7101<TPage>(ZeitRmMode listMode) where TPage : Xamarin.Forms.Page
        {
            await app.OpenBelegart("ZT");
            await LoginMitarbeiter("4711");
            var list = (PpsZeiterfassungListViewModel)(await app.WaitFor<FaBelegZeitListPage>()).BindingContext;
            await Task.Delay(300);
            Assert.Equal(listMode, list.Mode);
            await list.SelectCommand.ExecuteAsync(list.ListSource.Single(f => f.BelId == 7101));
            return (PpsZeiterfassungViewModel)(await app.WaitFor<TPage>()).BindingContext;
        }

        dynamic Row7101() { using var server = app.Server(); return server.QuerySingle("select * from abaMdeRueckMeldungen where ReferenzBelID = 7101 and MdeBelegkennzeichen = 'ZT'"); }

        [Fact]
        public async Task TimeRecordingStartsPausesAndEndsATimeOnAProductionOrder()
        {
            var start = await OpenTimeOf7101<FaBelegZeitStartPage>(ZeitRmMode.Start);
            start.BelegPositionBezeichnung = "7101/71011";   // the operation's label scanned
            await start.SubmitFaInputCommand.ExecuteAsync();
            await start.StartCommand.ExecuteAsync();
            await app.WaitFor<BelegartPage>();   // one order a pass (MultiBelegModus 0)
            var rm = Row7101();
            Assert.Equal(("4711", 71011L, "ZT-AG", "mde1"), ((string)rm.Mitarbeiternummer, (long)rm.ReferenzBelPosID, (string)rm.Arbeitsplatznummer, (string)rm.MdeErfasserStart));
            Assert.True(rm.DatumZeitStart != null && rm.PauseStart == null && rm.DatumZeitEnde == null);

            // opened again, the running time is offered for pause/end
            var pause = await OpenTimeOf7101<FaBelegZeitPauseEndPage>(ZeitRmMode.PauseOrEnd);
            await pause.PauseCommand.ExecuteAsync();
            await app.WaitFor<BelegartPage>();
            rm = Row7101();
            Assert.True(rm.PauseStart != null && rm.PauseEnde == null && rm.DatumZeitEnde == null);

            var end = await OpenTimeOf7101<FaBelegZeitPauseEndPage>(ZeitRmMode.PauseOrEnd);
            end.MengeShown = end.MengeGutShown = "4";
            await end.StopCommand.ExecuteAsync();
            await app.WaitFor<BelegartPage>();
            rm = Row7101();
            Assert.Equal((4m, 4m, "mde1"), ((decimal)rm.Menge, (decimal)rm.MengeGut, (string)rm.MdeErfasserEnde));
            Assert.True(rm.DatumZeitEnde != null && rm.PauseEnde == rm.DatumZeitEnde);   // the open pause ends with the time
        }

        [Fact]
        public async Task ClearedEndTimeStaysEmptyInsteadOfMidnight()
        {
            var end = new PpsZeitErfassungBatchViewModel { BatchRueckmeldung = new MdeRueckmeldungBatchItem { TemplateRueckmeldung = new MdeRueckMeldungenItem { DatumZeitStart = System.DateTime.Today.AddHours(7) } } };
            end.End = new System.TimeSpan(9, 0, 0);
            end.End = null;   // the end time cleared and submitted
            await end.SubmitEndTimeCommand.ExecuteAsync();
            Assert.Null(end.End);
        }

        static string BatchRows(string kz) => $"select * from abaMdeRueckMeldungen where MdeBelegkennzeichen = '{kz}' order by ReferenzBelID";

        // The batch list after the employee's staff number, then the operation ZT-AG picked from it: the start page.
        async Task<PpsZeitErfassungBatchViewModel> OpenBatchStart(string kz)
        {
            await app.OpenBelegart(kz);
            await LoginMitarbeiter("4711");
            var list = (PpsZeitErfassungBatchListViewModel)(await app.WaitFor<PpsZeiterfassungBatchListPage>()).BindingContext;
            Assert.Equal(ZeitRuckmeldungBatchMode.New, list.Mode);
            list.ItemSelected = list.ListSource.Single(i => i.BatchRueckmeldung.Arbeitsgang == "ZT-AG");
            await list.SelectCommand.ExecuteAsync();
            return (PpsZeitErfassungBatchViewModel)(await app.WaitFor<PpsZeiterfassungBatchStartPage>()).BindingContext;
        }

        // Orders ticked in the order choice the app opened, then confirmed.
        async Task ChooseOrders(params int[] belIds)
        {
            var fas = (PpsZeitBatchSelectFaViewModel)(await app.WaitFor<PpsZeiterfassungBatchSelectFaPage>()).BindingContext;
            foreach (var belId in belIds)
            {
                fas.SelectedObject = fas.ListSource.Single(f => f.FaBelId == belId);
                fas.ItemSelectedCommand.Execute(null);
                for (var i = 0; i < 50 && !fas.SelectedObject.Selected; i++) await Task.Delay(100);
            }
            fas.SubmitCommand.Execute(null);
        }

        // After a save the app lists the employee's batches again, the started one to end: picked, its end page.
        async Task<PpsZeitErfassungBatchViewModel> OpenBatchEnd()
        {
            PpsZeitErfassungBatchListViewModel list = null;
            for (var i = 0; i < 50 && list == null; i++) { await Task.Delay(100); list = app.Top.BindingContext as PpsZeitErfassungBatchListViewModel; }
            Assert.Equal(ZeitRuckmeldungBatchMode.End, list.Mode);
            list.ItemSelected = list.ListSource.Single();
            await list.SelectCommand.ExecuteAsync();
            return (PpsZeitErfassungBatchViewModel)(await app.WaitFor<PpsZeiterfassungBatchEndPage>()).BindingContext;
        }

        // Ends the open batch with the typed quantity, then leaves the list the app shows again.
        async Task EndBatch(PpsZeitErfassungBatchViewModel end, string menge, System.Func<Task> chooseOrders = null)
        {
            end.MengeShown = menge;   // typed into the quantity field and confirmed
            await end.SubmitMengeCommand.ExecuteAsync();
            var stopping = end.StopCommand.ExecuteAsync();
            if (chooseOrders != null) await chooseOrders();
            await stopping;
            for (var i = 0; i < 50 && !(app.Top.BindingContext is PpsZeitErfassungBatchListViewModel l && l.Mode == ZeitRuckmeldungBatchMode.New); i++) await Task.Delay(100);
            await app.Top.Navigation.PopAsync();
            await app.WaitFor<BelegartPage>();
        }

        [Fact]
        public async Task BatchTimeRecordingStartsOneTimeOnSeveralOrdersAndEndsThemTogether()
        {
            // mode 3: the orders are chosen when the time starts
            var start = await OpenBatchStart("ZTB");
            var starting = start.StartCommand.ExecuteAsync();
            await ChooseOrders(7101, 7102);
            await starting;
            using (var server = app.Server())
            {
                var rows = server.Query(BatchRows("ZTB")).ToList();
                Assert.Equal(new[] { 7101L, 7102L }, rows.Select(r => (long)r.ReferenzBelID));
                Assert.Single(rows.Select(r => (string)r.BatchId).Distinct());
                Assert.All(rows, r => Assert.Equal(("ZT-AG", "4711", null), ((string)r.Arbeitsplatznummer, (string)r.Mitarbeiternummer, (object)r.DatumZeitEnde)));
            }

            await EndBatch(await OpenBatchEnd(), "3");
            using (var server = app.Server())
            {
                var rows = server.Query(BatchRows("ZTB")).ToList();
                Assert.Equal(2, rows.Count);
                Assert.All(rows, r => Assert.Equal((3m, 3m, "mde1"), ((decimal)r.Menge, (decimal)r.MengeGut, (string)r.MdeErfasserEnde)));
                Assert.All(rows, r => Assert.NotNull(r.DatumZeitEnde));
            }
        }

        [Fact]
        public async Task BatchChosenAtTheEndReplacesTheStartedRowByOneRowPerOrder()
        {
            // mode 4: the time starts on the operation alone, the orders follow when it ends
            var start = await OpenBatchStart("ZTE");
            await start.StartCommand.ExecuteAsync();
            using (var server = app.Server())
                Assert.Equal(0L, (long)server.QuerySingle(BatchRows("ZTE")).ReferenzBelID);

            await EndBatch(await OpenBatchEnd(), "2", () => ChooseOrders(7101, 7102));
            using (var server = app.Server())
            {
                var rows = server.Query(BatchRows("ZTE")).ToList();
                Assert.Equal(new[] { 7101L, 7102L }, rows.Select(r => (long)r.ReferenzBelID));
                Assert.All(rows, r => Assert.Equal(2m, (decimal)r.Menge));
                Assert.All(rows, r => Assert.NotNull(r.DatumZeitEnde));
            }
        }
    }
}
