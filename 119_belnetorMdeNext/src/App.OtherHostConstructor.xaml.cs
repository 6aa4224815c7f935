/*
 * Wraps the Xamarin.Forms application around a ready-built generic host: the constructor keeps the
 * host, starts it, exposes its service provider, then loads the XAML part of the class.
 */
using belnetor.Extensions.Data;
using belnetor.Extensions.DataSync;
using belnetor.Extensions.Http;
using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.Pages.Authentication;
using belnetor.Mde.Next.Pages.Settings;
using belnetor.Mde.Next.Resources;
using Microsoft.Data.Sqlite;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Hosting;
using Microsoft.Extensions.Http;
using Microsoft.Extensions.Logging;
using MvvmHelpers;
using Plugin.Connectivity;
using Rg.Plugins.Popup.Services;
using Xamarin.Essentials;
using Xamarin.Forms;
using Xamarin.Forms.Internals;

using SynchronizationContext = belnetor.Extensions.Data.SynchronizationContext;

[assembly: ExportFont("uncodedot.ttf", Alias = "dot")]

namespace belnetor.Mde.Next
{
    public partial class App
    {
        public App(IHost host)
        {
            AppHost = host;
            // Start blocks until the host's hosted services have started, so the constructor
            // returns only after that.
            AppHost.Start();
            Services = host.Services;
            // Runs last, so Services is already set while the XAML markup loads.
            InitializeComponent();
        }
    }
}
