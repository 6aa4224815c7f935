/*
 * Builds the app's dependency-injection host once and exposes its services through
 * ServiceProvider, which stays null until Init has run. Init loads the embedded appsettings.json
 * as host configuration and registers services through ConfigureServices. Platform services come
 * from Xamarin DependencyService and are registered as singletons. The HTTP provider is created on
 * demand and shows a busy popup around API calls.
 */
using System;
using System.Globalization;
using System.Net.Http;
using System.Reflection;
using belnetor.Extensions.Http;
using belnetor.Mde.Next.Data.Services;
using belnetor.Mde.Next.Services;
using belnetor.Mde.Next.Views;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Hosting;
using Microsoft.Extensions.Logging;
using Plugin.Connectivity;
using Rg.Plugins.Popup.Services;
using Xamarin.Essentials;
using Xamarin.Forms;

namespace belnetor.Mde.Next
{
	public static class Startup
	{
		public static IServiceProvider ServiceProvider { get; set; }

		public static INavigation Navigation()
		{
			return Application.Current.MainPage.Navigation;
		}

		public static void Init()
		{
			Assembly assembly = Assembly.GetExecutingAssembly();
			// Build reads this stream while assembling configuration, so Build has to stay inside
			// the using block.
			using (var stream = assembly.GetManifestResourceStream("belnetor.Mde.Next.appsettings.json"))
			{
				IHostBuilder builder = new HostBuilder()
				.ConfigureHostConfiguration(c =>
				{
					c.AddCommandLine(new string[] { $"ContentRoot={FileSystem.AppDataDirectory}" });
					c.AddJsonStream(stream);
				})
				.ConfigureLogging(l => l.AddDebug())
				.ConfigureServices((c, x) => ConfigureServices(x));

				var host = builder.Build();
				ServiceProvider = host.Services;
			}

			// Sets German number and date formatting for the calling thread once the host exists.
			System.Globalization.CultureInfo.CurrentCulture = new CultureInfo("de-DE");
		}

		static void ConfigureServices(IServiceCollection services)
		{
			// One device-service instance backs both the registration and SettingsService.
			IDeviceService de = DependencyService.Get<IDeviceService>(DependencyFetchTarget.GlobalInstance);

			services.AddHttpClient();

			services.AddSingleton<IDeviceService>(de);
			services.AddSingleton<IDialogService>(new DialogService());
			var setService = new SettingsService(de);
			services.AddSingleton<ISettingsService>(setService);
			services.AddSingleton<IErfassungRestoreService>(new ErfassungRestoreService(setService));
			// The factory delegate delays creation until first resolved, when the logger and HTTP
			// client factories exist, and it reuses the settings instance registered above.
			services.AddSingleton<IHttpRequestProvider, HttpRequestProvider>(s => CreateHttpRequestProvider(s, setService));


			var update = DependencyService.Get<IUpdateService>();
			AppUpdateManager updmgr = new AppUpdateManager(update);
			services.AddSingleton<IAppUpdateManager>(updmgr);
		}

		static HttpRequestProvider CreateHttpRequestProvider(IServiceProvider s, SettingsService setSrv)
		{
			var logfact = s.GetRequiredService<ILoggerFactory>();
			IHttpClientFactory httpFactory = s.GetRequiredService<IHttpClientFactory>();
			return new HttpRequestProvider(logfact.CreateLogger<HttpRequestProvider>(), httpFactory)
			{
				ApiCallStared = new Action(async () => await PopupNavigation.Instance.PushAsync(new BusyPopupPage())),
				ApiCallEnded = new Action(async () => {
					try
					{
						// Exceptions from closing popups are swallowed so that a failed close does
						// not surface from the callback.
						await PopupNavigation.Instance.PopAllAsync();
					}
					catch (Exception) { }
				})
			};
		}


	}
}
