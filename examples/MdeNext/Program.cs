using System;
using System.IO;
using System.Linq;
using belnetor.Mde.Next;
using belnetor.Mde.Next.Headless;
using belnetor.Mde.Next.ViewModels;
using belnetor.Mde.Next.Views;
using Xamarin.Forms;

// Usage: dotnet run --project examples/MdeNext -- [server address, default 127.0.0.1] [port, default 2728]
// Starts the app on the headless platform, enters the server address on the settings page and
// asks the server for its connections (GET /api/connections), as a person setting up a device would.
var host = args.Length > 0 ? args[0] : "127.0.0.1";
var port = args.Length > 1 ? int.Parse(args[1]) : 2728;
var storage = Path.Combine(Path.GetTempPath(), "mdenext-example");

HeadlessPlatform.Init(storage);
var app = new App();
Application.Current = app;
app.SendStart();

var flyout = (MainFlyoutPage)app.MainPage;
var first = ((NavigationPage)flyout.Detail).CurrentPage;
Console.WriteLine($"App started, first page: {first.GetType().Name} ({first.BindingContext?.GetType().Name})");

if (first is SettingsPage settings && settings.BindingContext is SettingsPageViewModel vm)
{
    vm.IpAdress = host;
    vm.Port = port;
    await vm.GetConnectionsCommand.ExecuteAsync();
    Console.WriteLine($"Server {host}:{port} offers {vm.DataConnections.Count} connection(s): "
        + string.Join(", ", vm.DataConnections.Select(c => c.Description)));
}

foreach (var m in Xamarin.CommunityToolkit.Extensions.VisualElementExtension.Messages)
    Console.WriteLine($"{m.Kind}: {m.Text}");
