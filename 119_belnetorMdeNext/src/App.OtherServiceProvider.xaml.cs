/*
 * Starts the Xamarin.Forms app from an injected service provider. The constructor copies the
 * repository, printer and log services into DependencyService as singletons before building the
 * main page, and OnStart forces the repository and sync client to resolve.
 */
using Microsoft.Extensions.DependencyInjection;
using System;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace belnetor.Mde.Next
{
    public partial class App : Application
    {
        private readonly IServiceProvider _serviceProvider;

        public App(IServiceProvider serviceProvider)
        {
            // A null provider fails here, before any XAML loads.
            _serviceProvider = serviceProvider ?? throw new ArgumentNullException(nameof(serviceProvider));

            InitializeComponent();

            // Runs after InitializeComponent and before AppPage is created, so the page can find
            // these services through DependencyService.
            DependencyService.RegisterSingleton(ActivatorUtilities.GetServiceOrCreateInstance<IRepository>(_serviceProvider));
            DependencyService.RegisterSingleton(ActivatorUtilities.GetServiceOrCreateInstance<IPrinterService>(_serviceProvider));
            DependencyService.RegisterSingleton(ActivatorUtilities.GetServiceOrCreateInstance<ILogService>(_serviceProvider));

            MainPage = new AppPage();
        }

        protected override void OnStart()
        {
            // The result is discarded; the call throws at startup if IRepository is not
            // registered.
            _ = _serviceProvider.GetRequiredService<IRepository>();
            // Resolved from AppHost.Instance, not from the injected provider.
            AppHost.Instance.Services.GetRequiredService<ISyncClient>();
        }

        protected override void OnSleep()
        {
        }

        protected override void OnResume()
        {
        }
    }
}
