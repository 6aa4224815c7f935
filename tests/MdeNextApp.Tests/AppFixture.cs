// the namespaces every test file of the app uses
global using System.Linq;
global using System.Threading.Tasks;
global using belnetor.Mde.Next.Data;
global using belnetor.Mde.Next.ViewModels;
global using belnetor.Mde.Next.Views;
global using Dapper;
global using Xunit;
using System;
using System.Collections;
using System.IO;
using System.Net;
using System.Net.Http;
using System.Net.Http.Json;
using System.Net.Sockets;
using System.Text.RegularExpressions;
using System.Threading;
using belnetor.Mde.Next;
using belnetor.Mde.Next.Headless;
using Xamarin.Forms;

namespace MdeNextApp.Tests
{
    /// <summary>
    /// The MdeNext server (153, its Program on a free port of 127.0.0.1, database: the schema scripts and the seeds of
    /// tests/MdeNextServer.Tests and examples/MdeNext) and the app started on the headless platform, set up as a
    /// person would (server address, connection from the list, database download) and logged in as mde1 at AP1.
    /// </summary>
    public sealed class AppFixture
    {
        public string DataDir { get; } = Directory.CreateTempSubdirectory("mdenext-app").FullName;
        public int Port { get; }
        public App App { get; }
        public SettingsPageViewModel Settings { get; }
        public string LocalDatabase { get; }

        public AppFixture()
        {
            Environment.SetEnvironmentVariable("BELNETOR_TRIPLEDES_KEY", Convert.ToBase64String(RandomNumberGenerator(24)));
            Environment.SetEnvironmentVariable("BELNETOR_TRIPLEDES_IV", Convert.ToBase64String(RandomNumberGenerator(8)));
            Environment.SetEnvironmentVariable("BELNETOR_SQLSERVER_DATA", DataDir);
            CreateServerDatabase();
            var listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            Port = ((IPEndPoint)listener.LocalEndpoint).Port;
            listener.Stop();
            File.Delete(Path.Combine(AppContext.BaseDirectory, "belnetor.Data"));
            new Thread(() => belnetor.MdeNext.Server.Program.Main(new[] { "--urls", $"http://127.0.0.1:{Port}", "--applicationName", "belnetor.MdeNext.Server" })) { IsBackground = true }.Start();
            using (var http = new HttpClient { BaseAddress = new Uri($"http://127.0.0.1:{Port}/") })
            {
                var conn = new { Server = DataDir, Database = "belnetor", User = "sa", ManId = 1 };
                for (var i = 0; ; i++)
                    try { Ok(http.PostAsJsonAsync("api/connections/AttachGlobal", conn).Result); break; }
                    catch (AggregateException) when (i < 100) { Thread.Sleep(200); }
                Ok(http.PostAsJsonAsync("api/connections/Add", conn).Result);
            }

            HeadlessPlatform.Init(Path.Combine(DataDir, "device"));
            App = new App();
            HeadlessPlatform.LoadApplication(App);
            Settings = (SettingsPageViewModel)Top.BindingContext;
            Task.Run(SetupAndLogin).Wait();
            LocalDatabase = Settings.SelectedConnection.GetDatabaseFullFilePath();
        }

        static void Ok(HttpResponseMessage response)
        {
            if (!response.IsSuccessStatusCode)
                throw new HttpRequestException($"{response.RequestMessage.RequestUri}: {(int)response.StatusCode} {response.Content.ReadAsStringAsync().Result}");
        }

        static byte[] RandomNumberGenerator(int n) => System.Security.Cryptography.RandomNumberGenerator.GetBytes(n);

        async Task SetupAndLogin()
        {
            Settings.IpAdress = "127.0.0.1";
            Settings.Port = Port;
            var choose = Settings.GetConnectionsCommand.ExecuteAsync();
            var list = (await WaitFor<ListViewPage>()).FindByName<ListView>("ViewList");
            list.SelectedItem = ((IList)list.ItemsSource)[0];
            await choose;
            await Settings.SyncDatabaseCommand.ExecuteAsync();
            var login = (LoginPageViewModel)(await WaitFor<LoginPage>()).BindingContext;
            login.UserName = "mde1";
            login.Password = "geheim";
            login.Arbeitsplatz = "AP1";
            await login.LoginCommand.ExecuteAsync();
            await WaitFor<BelegartPage>();
        }

        public Page Top => ((NavigationPage)((MainFlyoutPage)App.MainPage).Detail).CurrentPage;

        public async Task<T> WaitFor<T>() where T : Page
        {
            for (var i = 0; i < 300; i++)
            {
                if (Top is T page) return page;
                await Task.Delay(100);
            }
            throw new TimeoutException($"{typeof(T).Name} did not open (showing {Top.GetType().Name}): {Shown}");
        }

        // The messages the app showed the person: toasts and open popups.
        public static string Shown => string.Join(" | ", Xamarin.CommunityToolkit.Extensions.VisualElementExtension.Messages.Select(m => m.Text)
            .Concat(Rg.Plugins.Popup.Services.PopupNavigation.Instance.PopupStack.OfType<DialogBasePopUpPage>().Select(p => p.Message)));

        /// <summary>Picks an entry of the list page the app opened (as a tap on it), once the list holds it.</summary>
        public async Task Pick<T>(Func<T, bool> which)
        {
            var list = (await WaitFor<ListViewPage>()).FindByName<ListView>("ViewList");
            for (var i = 0; i < 50 && !(list.ItemsSource is IEnumerable items && items.Cast<object>().OfType<T>().Any(which)); i++)
                await Task.Delay(100);
            list.SelectedItem = ((IEnumerable)list.ItemsSource).Cast<T>().First(which);
        }

        /// <summary>Taps a document type on the document-type page, as a person starts its workflow.</summary>
        public async Task OpenBelegart(string kennzeichen)
        {
            var types = await WaitFor<BelegartPage>();
            var item = ((IEnumerable)types.FindByName<ListView>("ListBelegart").ItemsSource).Cast<BelegartViewItem>().Single(i => i.Belegart.Kennzeichen == kennzeichen);
            types.BelegartTapped(item.Belegart);
        }

        /// <summary>Waits for the app's yes/no popup and answers yes.</summary>
        public static async Task ConfirmYes()
        {
            for (var i = 0; i < 100 && !(Rg.Plugins.Popup.Services.PopupNavigation.Instance.PopupStack.LastOrDefault() is DialogBasePopUpPage); i++)
                await Task.Delay(100);
            ((DialogBasePopUpPage)Rg.Plugins.Popup.Services.PopupNavigation.Instance.PopupStack.Last()).YesCommand.Execute(null);
        }

        /// <summary>Taps a document type by its Kennzeichen, as a favourite tap does (the handler loads the type by its Kennzeichen).</summary>
        public async Task OpenByKennzeichen(string kennzeichen)
        {
            var types = await WaitFor<BelegartPage>();
            types.BelegartTapped(new MdeBelegartenItem { Kennzeichen = kennzeichen });
        }

        /// <summary>The capture page's view model, once the page has suggested the next position (and cleared its fields).</summary>
        public async Task<PositionErfassungViewModel> OpenCapture()
        {
            var vm = (PositionErfassungViewModel)(await WaitFor<ErfassungPositionenPage>()).BindingContext;
            await Task.Delay(1500);
            return vm;
        }

        /// <summary>Taps the document type by its Kennzeichen, then the capture page it opens.</summary>
        public async Task<PositionErfassungViewModel> OpenCapture(string kennzeichen)
        {
            await OpenByKennzeichen(kennzeichen);
            return await OpenCapture();
        }

        /// <summary>A scanned bin, confirmed in the list the app opens; what the app shows next is the caller's.</summary>
        public async Task ScanBin(PositionErfassungViewModel vm, string bin)
        {
            vm.Kurzbezeichnung = vm.KurzbezeichnungScanned = bin;
            vm.SubmitLagerPlatzCommand.Execute(null);
            var bins = (SelectItemBaseViewModel<LagerplaetzeItem>)(await WaitFor<SearchableSelectItemPage>()).BindingContext;
            await Task.Delay(300);
            bins.SubmitCommand.Execute(null);
        }

        /// <summary>A scanned bin, confirmed in the list, back on the capture page.</summary>
        public async Task EnterBin(PositionErfassungViewModel vm, string bin)
        {
            await ScanBin(vm, bin);
            await WaitFor<ErfassungPositionenPage>();
            await Task.Delay(500);
        }

        /// <summary>A scanned article (or SSCC); then <paramref name="wait"/> ms for the page to take it.</summary>
        public async Task EnterArticle(PositionErfassungViewModel vm, string article, int wait = 1000)
        {
            vm.VENummer = vm.VENummerScanned = article;
            vm.SubmitArtikelCommand.Execute(null);
            await Task.Delay(wait);
        }

        /// <summary>A typed quantity (null: the one the page suggested) confirmed; then <paramref name="wait"/> ms for the position.</summary>
        public async Task EnterMenge(PositionErfassungViewModel vm, string menge = null, int wait = 1000)
        {
            if (menge != null) vm.Menge = menge;
            vm.HandleMengeInputCommand.Execute(null);
            await Task.Delay(wait);
        }

        /// <summary>One position: bin, article, quantity (then <paramref name="wait"/> ms).</summary>
        public async Task EnterPosition(PositionErfassungViewModel vm, string bin, string article, string menge, int wait = 1000)
        {
            await EnterBin(vm, bin);
            await EnterArticle(vm, article);
            await EnterMenge(vm, menge, wait);
        }

        /// <summary>The capture page the app opened, and one position on it.</summary>
        public async Task<PositionErfassungViewModel> CapturePosition(string bin, string article, string menge)
        {
            var vm = await OpenCapture();
            await EnterPosition(vm, bin, article, menge);
            return vm;
        }

        /// <summary>The save button, its question answered yes; what the app opens next is the caller's.</summary>
        public async Task SaveBeleg(PositionErfassungViewModel vm)
        {
            vm.SaveBelegCommand.Execute(null);
            await ConfirmYes();
        }

        /// <summary>Saves the document and waits until the workflow is back on the document-type page.</summary>
        public async Task SaveAndConfirm(PositionErfassungViewModel vm)
        {
            await SaveBeleg(vm);
            await WaitFor<BelegartPage>();
            await Task.Delay(500);
        }

        /// <summary>The server's database (SQLite file of the SQL Server stand-in).</summary>
        public System.Data.IDbConnection Server() => new belnetor.Data.DataConnection { Server = DataDir, Database = "belnetor", ManId = 1, User = "sa" }.GetDbConnection();

        void CreateServerDatabase()
        {
            var root = AppContext.BaseDirectory;
            while (!Directory.Exists(Path.Combine(root, "153_belnetorMdeNextServer"))) root = Path.GetDirectoryName(root);
            var scripts = Directory.GetDirectories(root, "???_*").Select(d => Path.Combine(d, "sql")).Where(Directory.Exists)
                .OrderBy(d => d, StringComparer.Ordinal)
                .SelectMany(d => Directory.GetFiles(d, "*.sql").OrderBy(f => f, StringComparer.Ordinal))
                .Prepend(Path.Combine(root, "stubs/RenlarexHost/ErpSchema.sql"));
            using var conn = new belnetor.Data.DataConnection { Server = DataDir, Database = "belnetor", ManId = 1, User = "sa" }.GetDbConnection();
            conn.Open();
            foreach (var file in scripts)
                Run(conn, file, skipFailures: true);
            Run(conn, Path.Combine(root, "tests/MdeNextServer.Tests/seed.sql"));
            Run(conn, Path.Combine(root, "examples/MdeNext/seed.sql"));
            foreach (var file in Directory.GetFiles(Path.Combine(root, "tests/MdeNextApp.Tests"), "seed-*.sql").OrderBy(f => f, StringComparer.Ordinal))
                Run(conn, file);
        }

        // A T-SQL script batch by batch (GO lines); schema scripts skip a batch the stand-in cannot run, as the host does.
        static void Run(System.Data.IDbConnection conn, string file, bool skipFailures = false)
        {
            foreach (var batch in Regex.Split(File.ReadAllText(file), @"^\s*GO\s*;?\s*$", RegexOptions.Multiline | RegexOptions.IgnoreCase))
            {
                if (string.IsNullOrWhiteSpace(Regex.Replace(batch, @"--[^\n]*", ""))) continue;
                using var cmd = conn.CreateCommand();
                cmd.CommandText = batch;
                try { cmd.ExecuteNonQuery(); }
                catch (Exception) when (skipFailures) { }
            }
        }
    }

    [CollectionDefinition("app")]
    public class AppCollection : ICollectionFixture<AppFixture> { }
}
