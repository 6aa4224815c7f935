using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.Sockets;
using belnetor.Mde.Next.Services;
using belnetor.Stubs.WaageStandIn;
using Xamarin.Forms;

namespace MdeNextApp.Tests
{
    /// <summary>Scale command from a barcode, my captured documents, app update: driven on the started app against the started server.</summary>
    [Collection("app")]
    public class MiscJobTests(AppFixture app)
    {
        // the server's folder of app files (the server runs in this process)
        static string UpdateFolder => Directory.CreateDirectory(Path.Combine(AppContext.BaseDirectory, "Update")).FullName;

        static int FreePort()
        {
            var l = new TcpListener(IPAddress.Loopback, 0);
            l.Start();
            var port = ((IPEndPoint)l.LocalEndpoint).Port;
            l.Stop();
            return port;
        }

        // APP-18: a scale barcode scanned into the quantity of the capture page weighs on scale 918 (through the
        // server) and the net weight becomes the position's quantity.
        [Fact]
        public async Task ScaleBarcodeInTheQuantityWeighsAndTakesTheNetWeight()
        {
            using var scale = new ScaleStandIn("mettler", FreePort()) { Load = 2.054m };
            scale.Start();
            using (var server = app.Server())
                server.Execute("update abaWaage set ConnectionString = @cs where Mandant = 1 and WaageId = 918",
                    new { cs = $"IPAddress=127.0.0.1;Port={scale.Port};Timeout=3000;WaageNummer=1" });

            await app.OpenBelegart("UM");
            var vm = await app.OpenCapture();
            await app.EnterBin(vm, "MSC-01");
            await app.EnterArticle(vm, "MSC-1");
            await app.EnterMenge(vm, "0001" + "918" + "001" + "000" + "000000000", wait: 0);   // ident, scale, weigh, no print/memo, protocol
            for (var i = 0; i < 100 && vm.MdeBuilder.MdeBeleg.Positionen.Count == 0; i++) await Task.Delay(100);
            await Task.Delay(500);
            await app.SaveAndConfirm(vm);

            Assert.NotEmpty(scale.Received);
            using var db = app.Server();
            Assert.Equal(2.054m, db.QuerySingle<decimal>("select p.Menge from abaMdeBelegePositionen p where p.MachineID = 'HEADLESS-01' and p.Artikelnummer = 'MSC-1'"));
        }

        // A scale that cannot be reached: the error is shown and no quantity is taken; a typed quantity passes unchanged;
        // the init barcode gives no quantity either.
        [Fact]
        public async Task ScaleErrorIsShownAndTakesNoQuantity()
        {
            using (var server = app.Server())
                server.Execute("update abaWaage set ConnectionString = @cs where Mandant = 1 and WaageId = 918",
                    new { cs = $"IPAddress=127.0.0.1;Port={FreePort()};Timeout=1000;WaageNummer=1" });
            var messages = Xamarin.CommunityToolkit.Extensions.VisualElementExtension.Messages;
            var before = messages.Count;
            var vm = new MdeBaseViewModel(app.Top.Navigation);

            Assert.Null(await vm.GetWaageInput("0001918001000000000000"));
            Assert.Contains(messages.Skip(before), m => m.BackgroundColor == (Color)Application.Current.Resources["Error"]);
            Assert.Equal("12.5", await vm.GetWaageInput("12.5"));
            Assert.Null(await vm.GetWaageInput("0001918000000000000000"));   // init: no quantity
        }

        // The scale barcode: ident(4) scale(3) mode(3) flags(3: 1 print, 2 memo) value(9); only 22 characters are one.
        [Fact]
        public void ScaleBarcodeIsReadByItsFields()
        {
            var weigh = WaageCommandRequest.FromBarCode("0001" + "918" + "001" + "003" + "000000042");
            Assert.Equal((918, WaageCommand.Wiegen, 42, true, true), (weigh.WaageId, weigh.Command, weigh.ProtocolId, weigh.WithPrint, weigh.WithMemo));
            var tara = WaageCommandRequest.FromBarCode("0001" + "918" + "092" + "000" + "000001250");   // tare, two decimals
            Assert.Equal((WaageCommand.Tara, 12.50m, false), (tara.Command, tara.TaraGewicht, tara.WithPrint));
            Assert.Equal(WaageCommand.Tarieren, WaageCommandRequest.FromBarCode("0001918100000000000000").Command);
            Assert.Null(WaageCommandRequest.FromBarCode("12.5"));
            Assert.Throws<WaageCommandParserException>(() => WaageCommandRequest.FromBarCode("0001XYZ001000000000000"));
        }

        // APP-20: the flyout's "my documents" lists mde1's documents from the server; the one the server could not book
        // shows its error, and clearing it on the document's info page clears it on the server.
        [Fact]
        public async Task MyDocumentsShowTheErrorAndClearingItClearsItOnTheServer()
        {
            ((MainFlyoutPage)app.App.MainPage).MenuPage.IstBelege.SendClicked();
            var page = await app.WaitFor<ListViewWithFilterPage>();
            var list = page.FindByName<ListView>("list");
            for (var i = 0; i < 50 && list.ItemsSource == null; i++) await Task.Delay(100);
            var items = ((System.Collections.IEnumerable)list.ItemsSource).Cast<MdeIstBelegListItemViewModel>().ToList();
            var doc = items.Single(b => b.BelegItem.MachineID == "MSC-DEV");
            Assert.Equal((BelegStatus.Error, 1, "Lagerplatz MSC-01 gesperrt"), (doc.BelegItem.BelegStatus, doc.BelegItem.AnzahlPositionen, doc.BelegItem.Meldung));

            list.NotifyRowTapped(items.IndexOf(doc), null);   // a tap on the document
            var info = (MdeBelegInfoVewModel)(await app.WaitFor<MdeBelegInfoPage>()).BindingContext;
            Assert.Equal("Lagerplatz MSC-01 gesperrt", info.Message);
            await ((MvvmHelpers.Interfaces.IAsyncCommand)info.ClearMessageCommand).ExecuteAsync();
            await info.Navigation.PopAsync();
            await app.Top.Navigation.PopAsync();
            await app.WaitFor<BelegartPage>();

            Assert.False(info.ShowMessage);
            using var db = app.Server();
            var row = db.QuerySingle("select b.Status, b.MdeFehler, p.MdeFehler as PosFehler from abaMdeBelege b join abaMdeBelegePositionen p on p.MachineID = b.MachineID and p.MdeBelID = b.MdeBelID where b.MachineID = 'MSC-DEV' and b.MdeBelID = 918001");
            Assert.Equal((0L, null, null), ((long)row.Status, (string)row.MdeFehler, (string)row.PosFehler));
        }
        // A second quick back press on "my documents" closes only the list: the page below stays.
        [Fact]
        public async Task ASecondQuickBackOnMyDocumentsClosesOnlyTheList()
        {
            var below = await app.WaitFor<BelegartPage>();
            ((MainFlyoutPage)app.App.MainPage).MenuPage.IstBelege.SendClicked();
            var page = await app.WaitFor<ListViewWithFilterPage>();
            page.SendBackButtonPressed();
            page.SendBackButtonPressed();   // pressed again before the list is gone
            await Task.Delay(300);
            Assert.Same(below, app.Top);
        }

        // APP-22: the update check (as the device head starts it) finds a newer app on the server, the person agrees,
        // the package is downloaded from the server and handed to the device's installer.
        [Fact]
        public async Task UpdateCheckDownloadsTheNewerAppFromTheServerAndInstallsIt()
        {
            var apk = Path.Combine(UpdateFolder, "belnetor.mde.next.1.5.0.apk");
            var content = Enumerable.Range(0, 5000).Select(i => (byte)(i * 7)).ToArray();
            File.WriteAllBytes(apk, content);
            var asked = new List<string>();
            var owner = new object();
            MessagingCenter.Subscribe<Page, Xamarin.Forms.Internals.AlertArguments>(owner, Page.AlertSignalName, (p, a) => { asked.Add(a.Title); a.SetResult(true); });
            try
            {
                var manager = (IAppUpdateManager)belnetor.Mde.Next.Startup.ServiceProvider.GetService(typeof(IAppUpdateManager));
                await manager.CheckForUpdatesAsync();
            }
            finally
            {
                MessagingCenter.Unsubscribe<Page, Xamarin.Forms.Internals.AlertArguments>(owner, Page.AlertSignalName);
                File.Delete(apk);
            }

            Assert.Single(asked);
            Assert.Equal(content, File.ReadAllBytes(Path.Combine(app.DataDir, "device", "updates", "installed.package")));
        }
        // The device's APK check (Tools/UpdateManager): a version on the server other than the device's is offered.
        [Fact]
        public async Task ApkCheckOffersTheServersOtherVersion()
        {
            var manager = new belnetor.Mde.Next.Tools.UpdateManager(app.Top.Navigation);
            Assert.False(await manager.IsNewVesrsionExist());   // no app file on the server
            var apk = Path.Combine(UpdateFolder, "belnetor.mde.next.1.5.0.apk");
            File.WriteAllText(apk, "apk 1.5.0");
            try
            {
                var check = manager.IsNewVesrsionExist();
                await AppFixture.ConfirmYes();
                Assert.True(await check);
            }
            finally { File.Delete(apk); }
        }
    }
}
