using System;
using System.Reflection;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Hosting;
using Microsoft.Extensions.Logging;
using belnetor.Extensions.DataSync;
using belnetor.Mde.Next.Models;
using belnetor.Mde.Next.Services.Authorization;
using belnetor.Mde.Next.Services.DataSync;
using belnetor.Mde.Next.Views.Jobs;
using belnetor.Mde.Next.Views.Start;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;
using Plugin.Connectivity;
using Plugin.Connectivity.Abstractions;

namespace belnetor.Mde.Next {
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class App : Application {

        public static new App Current => (App)Application.Current;

        public static double TabletWidthThreshold { get; set; } = 900.0;

        public static double ScreenWidth => Math.Min(Current.MainPage.Width,
            Current.MainPage.Height);

        public static IHost Host { get; private set; }

        public App() : base() {
            InitializeComponent();

            var host = new HostBuilder()
                .ConfigureAppConfiguration(ConfigureAppConfiguration)
                .ConfigureServices(ConfigureServices)
                .ConfigureLogging(ConfigureLogging)
                .Build();

            App.Host = host;
        }

        private void ConfigureAppConfiguration(HostBuilderContext context, IConfigurationBuilder builder) {
#if TEST
            const string envName = "Test";
#endif
#if PROD
            const string envName = "Prod";
#endif
            if (string.IsNullOrWhiteSpace(envName)) {
                throw new ApplicationException("No application environment configured! Choose between Test and Prod in project settings > build.");
            }

            builder.SetBasePath(System.IO.Directory.GetCurrentDirectory())
                .AddJsonFile($"{envName}Backend.json", optional: true, reloadOnChange: true)
                .AddPropertiesFile($"{envName}Backend.properties", optional: true, reloadOnChange: true)
                .AddJsonFile($"local.json", optional: true, reloadOnChange: true)
                .AddPropertiesFile($"local.properties", optional: true, reloadOnChange: true);
        }

        private void ConfigureServices(HostBuilderContext context, IServiceCollection services) {
            var assembly = Assembly.GetExecutingAssembly();
            services.AddApplicationSettings(assembly, context.Configuration);

            services.AddHttpClient();
            services.AddHttpConnectivityClient();
            services.AddRestClient<RestClient>();

            services.AddSingleton<DatabaseProvider>();
            services.AddSingleton<DataSyncStatusStore>();
            services.AddSingleton<IDataSynchro, DataSynchro>();

            services.AddSingleton<ErrorService>();
            services.AddSingleton<IConfigProvider, ConfigProvider>();
            services.AddSingleton<IVersionProvider, VersionProvider>();

            services.AddSingleton<ISessionStore, SessionStore>();
            services.AddSingleton<IProtokollService, ProtokollService>();
            services.AddSingleton<IAuthTokenService, AuthTokenService>();
            services.AddSingleton<TechnikerUeberpruefenService>();
            services.AddSingleton<AwsfRefreshService>();
            services.AddSingleton<DataAdapter>();
            services.AddSingleton<IAwsfService, AwsfService>();
            services.AddSingleton<AwsfKarte>();

            services.AddSingleton<IToastService, ToastService>();
            services.AddSingleton<IConnectivity, ConnectivityImplementation>();

            services.AddTransient<BaseViewModel>();
            services.AddTransient<LoginPage>();
            services.AddTransient<LoginViewModel>();
            services.AddTransient<AuswahlPage>();
            services.AddTransient<AuswahlViewModel>();
            services.AddTransient<MenuePage>();
            services.AddTransient<MenueViewModel>();
            services.AddTransient<PruefungenPage>();
            services.AddTransient<PruefungenViewModel>();
            services.AddTransient<FilterPage>();
            services.AddTransient<FilterViewModel>();
            services.AddTransient<JobPage>();
            services.AddTransient<JobViewModel>();
            services.AddTransient<JobProtokollKopfPage>();
            services.AddTransient<JobProtokollKopfViewModel>();
            services.AddTransient<JobProtokollPositionenPage>();
            services.AddTransient<JobProtokollPositionenViewModel>();
            services.AddTransient<JobProtokollFotodokuPage>();
            services.AddTransient<JobProtokollFotodokuViewModel>();
            services.AddTransient<JobProtokollKennzahlenPage>();
            services.AddTransient<JobProtokollKennzahlenViewModel>();
            services.AddTransient<JobProtokollUnterschriftPage>();
            services.AddTransient<JobProtokollUnterschriftViewModel>();
            services.AddTransient<JobProtokollAbschließenPage>();
            services.AddTransient<JobProtokollAbschließenViewModel>();
            services.AddTransient<JobProtokollPositionPopupPage>();
            services.AddTransient<JobProtokollPositionPopupViewModel>();
            services.AddTransient<JobProtokollErledigtPopupBMKPage>();
            services.AddTransient<JobSchnittstellePage>();
            services.AddTransient<JobSchnittstelleViewModel>();
            services.AddTransient<AwsfPage>();
            services.AddTransient<AwsfViewModel>();
            services.AddTransient<TechnikerUeberpruefenPage>();
            services.AddTransient<TechnikerUeberpruefenViewModel>();
            services.AddTransient<SettingsPage>();
            services.AddTransient<SettingsViewModel>();
            services.AddTransient<MaterialerfassungPage>();
            services.AddTransient<MaterialerfassungViewModel>();
            services.AddTransient<AuslöserPopupPage>();
            services.AddTransient<AuslöserPopupViewModel>();
            services.AddTransient<JobProtokollGeraeteerfassungViewModel>();
            services.AddTransient<JobProtokollGeraeteerfassungPage>();
            services.AddTransient<JobProtokollKennzahlenPopupPage>();
            services.AddTransient<JobProtokollKennzahlenPopupViewModel>();
        }

        private void ConfigureLogging(HostBuilderContext context, ILoggingBuilder logging) {
            logging.AddDebug();
        }

        private DataTemplate CreateMatchcodeNummerTemplate() {
            return new DataTemplate(() => {
                var matchcodeLabel = new Label {
                    FontSize = 18,
                    FontAttributes = FontAttributes.Bold,
                    TextColor = (Color)Resources["BlueDarkest"],
                    LineBreakMode = LineBreakMode.TailTruncation,
                    MinimumHeightRequest = 24,
                    HorizontalOptions = LayoutOptions.StartAndExpand
                };
                matchcodeLabel.SetBinding(Label.TextProperty, "Matchcode");

                var nummerLabel = new Label {
                    FontSize = 16,
                    FontAttributes = FontAttributes.Bold,
                    TextColor = (Color)Resources["GrayDarker"],
                    LineBreakMode = LineBreakMode.TailTruncation
                };
                nummerLabel.SetBinding(Label.TextProperty, "Nummer");

                var separator = new BoxView {
                    BackgroundColor = (Color)Resources["BlueLight"],
                    HeightRequest = 1
                };

                var stack = new StackLayout {
                    Spacing = 5,
                    Padding = new Thickness(16, 4)
                };
                stack.Children.Add(matchcodeLabel);
                stack.Children.Add(nummerLabel);
                stack.Children.Add(separator);

                return new ViewCell { View = stack };
            });
        }

        protected override void OnStart() {
            // Handle when your app starts
        }

        protected override void OnSleep() {
            // Handle when your app sleeps
        }

        protected override void OnResume() {
            // Handle when your app resumes
        }
    }
}
