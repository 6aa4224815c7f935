using System;
using System.Collections;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using belnetor.Mde.Next;
using belnetor.Mde.Next.Controls;
using belnetor.Extensions.Data;
using belnetor.Mde.Next.Headless;
using belnetor.Mde.Next.ViewModels;
using belnetor.Mde.Next.Views;
using Xamarin.Forms;

// Usage: dotnet run --project examples/MdeNext -- [server address, default 127.0.0.1] [port, default 2728]
//        [user, default mde1] [password, default geheim] [workstation, default AP1] [document type, default UM]
//        [bin, default HL-01] [article, default A-100] [quantity, default 3]
// Starts the app on the headless platform and drives it as a person would: device setup (server address,
// connection choice, database download), login, a document type from the tiles, and one capture
// (bin, article, quantity, save). What the app shows (toasts, pages) is printed.
var host = args.Length > 0 ? args[0] : "127.0.0.1";
var port = args.Length > 1 ? int.Parse(args[1]) : 2728;
var user = args.Length > 2 ? args[2] : "mde1";
var password = args.Length > 3 ? args[3] : "geheim";
var workstation = args.Length > 4 ? args[4] : "AP1";
var documentType = args.Length > 5 ? args[5] : "UM";
var bin = args.Length > 6 ? args[6] : "HL-01";
var article = args.Length > 7 ? args[7] : "A-100";
var quantity = args.Length > 8 ? args[8] : "3";
var storage = Path.Combine(Path.GetTempPath(), "mdenext-example");
if (Directory.Exists(storage)) Directory.Delete(storage, true);   // a new device: no settings, no local database

HeadlessPlatform.Init(storage);
var app = new App();
HeadlessPlatform.LoadApplication(app);
var flyout = (MainFlyoutPage)app.MainPage;

Page Top() => ((NavigationPage)flyout.Detail).CurrentPage;
async Task<T> WaitFor<T>(int seconds = 20) where T : Page
{
    for (var i = 0; i < seconds * 10; i++)
    {
        if (Top() is T page) return page;
        await Task.Delay(100);
    }
    throw new TimeoutException($"{typeof(T).Name} did not open (showing {Top().GetType().Name})");
}
int shown = 0;
void PrintMessages()
{
    var messages = Xamarin.CommunityToolkit.Extensions.VisualElementExtension.Messages;
    lock (messages)
        for (; shown < messages.Count; shown++)
            Console.WriteLine($"  app shows {messages[shown].Kind} ({messages[shown].BackgroundColor.ToHex()}): {messages[shown].Text}");
}

// A search list the app opens (bins, articles): the person confirms the entry the filter found.
async Task PickInList()
{
    var page = await WaitFor<SearchableSelectItemPage>();
    await Task.Delay(300);
    dynamic list = page.BindingContext;
    Console.WriteLine($"  list '{list.Title}' filtered by '{list.Filter}'");
    ((System.Windows.Input.ICommand)list.SubmitCommand).Execute(null);
}

// A question the app asks in a popup: the person answers yes.
async Task AnswerYes(int seconds = 20)
{
    for (var i = 0; i < seconds * 10; i++)
    {
        if (Rg.Plugins.Popup.Services.PopupNavigation.Instance.PopupStack.LastOrDefault() is DialogBasePopUpPage dialog)
        {
            Console.WriteLine($"  app asks: {dialog.GetType().Name}, answered yes");
            dialog.YesCommand.Execute(null);
            return;
        }
        await Task.Delay(100);
    }
    throw new TimeoutException("no question was asked");
}

Console.WriteLine($"App started, first page: {Top().GetType().Name}");

// 1. Device setup: server address, connection choice (the list page the app opens), database download.
var settings = (SettingsPageViewModel)Top().BindingContext;
settings.IpAdress = host;
settings.Port = port;
var choose = settings.GetConnectionsCommand.ExecuteAsync();
var list = await WaitFor<ListViewPage>();
var connections = (IList)list.FindByName<ListView>("ViewList").ItemsSource;
Console.WriteLine($"Server {settings.Host} offers {connections.Count} connection(s): "
    + string.Join(", ", connections.Cast<DataConnection>().Select(c => c.Name)));
list.FindByName<ListView>("ViewList").SelectedItem = connections[0];
await choose;
Console.WriteLine($"Connection chosen: {settings.SelectedConnection?.Name}");
await settings.SyncDatabaseCommand.ExecuteAsync();
PrintMessages();
Console.WriteLine($"Local database: {settings.SelectedConnection?.GetDatabaseFullFilePath()}");

// 2. Login with user, password and workstation.
var login = await WaitFor<LoginPage>();
var loginVm = (LoginPageViewModel)login.BindingContext;
loginVm.UserName = user;
loginVm.Password = password;
loginVm.Arbeitsplatz = workstation;
await loginVm.LoginCommand.ExecuteAsync();
PrintMessages();
await WaitFor<Page>();
var tiles = (BelegartenAnzeigeGruppePage)((NavigationPage)flyout.Detail).RootPage;
var buttons = tiles.FindByName<Grid>("AnzeigeGruppeGrid").Children.OfType<BelegBereichButton>().ToList();
Console.WriteLine($"Logged in as {user} at {workstation}; tiles: {string.Join(", ", buttons.Select(b => b.TitleText))}");

// 3. Pick the document type: its tile (with a single tile the app opens it itself), then the type in the list.
foreach (var button in buttons)
{
    if (buttons.Count > 1) button.TappedCommand.Execute(null);
    var types = await WaitFor<BelegartPage>();
    await Task.Delay(500);
    var items = ((IEnumerable)types.FindByName<ListView>("ListBelegart").ItemsSource).Cast<BelegartViewItem>().ToList();
    var item = items.FirstOrDefault(i => i.Belegart.Kennzeichen == documentType);
    if (item == null) { await types.Navigation.PopAsync(); continue; }
    Console.WriteLine($"Document types in '{button.TitleText}': {string.Join(", ", items.Select(i => i.Belegart.Kennzeichen))}; taking {documentType}");
    types.BelegartTapped(item.Belegart);
    break;
}

// 4. One capture: bin, article, quantity, save.
var capture = await WaitFor<ErfassungPositionenPage>();
var vm = (PositionErfassungViewModel)capture.BindingContext;
Console.WriteLine($"Capture page open: {vm.TitleCaption1} / {vm.TitleCaption2}");
await Task.Delay(1500);   // the page first suggests the next position (and clears the fields)
// The entry shows the scanned text (…Scanned) and the value the steps work on; a scan sets both.
vm.Kurzbezeichnung = vm.KurzbezeichnungScanned = bin;
vm.SubmitLagerPlatzCommand.Execute(null);
await PickInList();
await Task.Delay(1500);
vm.VENummer = vm.VENummerScanned = article;
vm.SubmitArtikelCommand.Execute(null);
await Task.Delay(1500);
vm.Menge = quantity;
vm.HandleMengeInputCommand.Execute(null);
await Task.Delay(1500);
PrintMessages();
Console.WriteLine($"Positions captured: {vm.MdeBuilder.MdeBeleg.Positionen.Count}: "
    + string.Join("; ", vm.MdeBuilder.MdeBeleg.Positionen.Select(p => $"{p.Artikelnummer} {p.Menge} {p.Mengeneinheit} @ {p.KurzbezeichnungLagerplatz}")));
vm.SaveBelegCommand.Execute(null);
await AnswerYes();
await Task.Delay(3000);
PrintMessages();
Console.WriteLine($"After save the app shows: {Top().GetType().Name}");

// 5. My last documents (flyout "IstBelege"): what the server now holds for this user.
var erfasst = await new belnetor.Mde.Next.DataProviders.MdeBelegDataProvider(Top().Navigation).GetErfassteBelege();
foreach (var b in erfasst)
    Console.WriteLine($"Server holds document {b.MdeBelID} from {b.MachineID}: {b.AnzahlPositionen} position(s), status {b.BelegStatus} {b.Meldung}");
PrintMessages();
