using System.Linq;
using System.Threading.Tasks;
using belnetor.Mde.Next;
using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.ViewModels;
using belnetor.Mde.Next.Views;
using Dapper;
using Xunit;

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

        const string BatchRows = "select * from abaMdeRueckMeldungen where MdeBelegkennzeichen = 'ZTB' order by ReferenzBelID";

        [Fact]
        public async Task BatchTimeRecordingStartsOneTimeOnSeveralOrdersAndEndsThemTogether()
        {
            await app.OpenBelegart("ZTB");
            await LoginMitarbeiter("4711");
            var list = (PpsZeitErfassungBatchListViewModel)(await app.WaitFor<PpsZeiterfassungBatchListPage>()).BindingContext;
            Assert.Equal(ZeitRuckmeldungBatchMode.New, list.Mode);
            list.ItemSelected = list.ListSource.Single(i => i.BatchRueckmeldung.Arbeitsgang == "ZT-AG");
            await list.SelectCommand.ExecuteAsync();

            // mode 3: the orders are chosen when the time starts
            var start = (PpsZeitErfassungBatchViewModel)(await app.WaitFor<PpsZeiterfassungBatchStartPage>()).BindingContext;
            var starting = start.StartCommand.ExecuteAsync();
            var fas = (PpsZeitBatchSelectFaViewModel)(await app.WaitFor<PpsZeiterfassungBatchSelectFaPage>()).BindingContext;
            foreach (var belId in new[] { 7101, 7102 })
            {
                fas.SelectedObject = fas.ListSource.Single(f => f.FaBelId == belId);
                fas.ItemSelectedCommand.Execute(null);
                for (var i = 0; i < 50 && !fas.SelectedObject.Selected; i++) await Task.Delay(100);
            }
            fas.SubmitCommand.Execute(null);
            await starting;

            using (var server = app.Server())
            {
                var rows = server.Query(BatchRows).ToList();
                Assert.Equal(new[] { 7101L, 7102L }, rows.Select(r => (long)r.ReferenzBelID));
                Assert.Single(rows.Select(r => (string)r.BatchId).Distinct());
                Assert.All(rows, r => Assert.Equal(("ZT-AG", "4711", null), ((string)r.Arbeitsplatznummer, (string)r.Mitarbeiternummer, (object)r.DatumZeitEnde)));
            }

            // back on the list, which now offers the started batch to end
            PpsZeitErfassungBatchListViewModel again = null;
            for (var i = 0; i < 50 && (again == null || again == list); i++) { await Task.Delay(100); again = app.Top.BindingContext as PpsZeitErfassungBatchListViewModel; }
            Assert.Equal(ZeitRuckmeldungBatchMode.End, again.Mode);
            again.ItemSelected = again.ListSource.Single();
            await again.SelectCommand.ExecuteAsync();
            var end = (PpsZeitErfassungBatchViewModel)(await app.WaitFor<PpsZeiterfassungBatchEndPage>()).BindingContext;
            end.MengeShown = "3";   // typed into the quantity field and confirmed
            await end.SubmitMengeCommand.ExecuteAsync();
            await end.StopCommand.ExecuteAsync();

            for (var i = 0; i < 50 && (app.Top.BindingContext == again || !(app.Top is PpsZeiterfassungBatchListPage)); i++) await Task.Delay(100);
            await app.Top.Navigation.PopAsync();
            await app.WaitFor<BelegartPage>();

            using (var server = app.Server())
            {
                var rows = server.Query(BatchRows).ToList();
                Assert.Equal(2, rows.Count);
                Assert.All(rows, r => Assert.Equal((3m, 3m, "mde1"), ((decimal)r.Menge, (decimal)r.MengeGut, (string)r.MdeErfasserEnde)));
                Assert.All(rows, r => Assert.NotNull(r.DatumZeitEnde));
            }
        }
    }
}
