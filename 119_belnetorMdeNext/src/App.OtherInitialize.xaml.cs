/*
 * Startup wiring for the App: Initialize registers logging, configuration and user settings, then
 * builds a first provider only to read the "dbpath" setting. That setting chooses an in-memory or
 * file-backed SQLite connection string, which is passed to BootstrapContext. The API repository is
 * registered next, and the final StartupProvider is built from the same collection. Initialize
 * then creates the cache directory, touches connectivity, and, when no upload date is stored yet,
 * seeds DateEventsTilllLastUploaded with a date three months before now.
 */
using System;
using belnetor.Extensions.Data;
using belnetor.Extensions.Data.Sqlite;
using belnetor.Mde.Next.Configuration;
using belnetor.Mde.Next.Controls;
using belnetor.Mde.Next.Data.Extensions;
using belnetor.Mde.Next.Data.Tables;
using belnetor.Mde.Next.ViewModels.Components;
using belnetor.Mde.Next.ViewModels.Events;
using belnetor.Mde.Next.ViewModels.Pages;
using belnetor.Mde.Next.ViewModels.Questionnaires;
using belnetor.Mde.Next.Views.Pages;
using belnetor.Mde.Next.Views.Questionnaires;
using Dapper.Contrib.Extensions;
using Microsoft.Data.Sqlite;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Hosting;
using Microsoft.Extensions.Logging;
using Plugin.Connectivity;
using Xamarin.CommunityToolkit.Extensions;
using Xamarin.Essentials;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace belnetor.Mde.Next
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class App : Application
    {
        #region resources

        void Initialize()
        {
            var services = new ServiceCollection();
            services.AddLogging(l => l.SetMinimumLevel(LogLevel.Trace).AddDebug());
            // The JSON file is added after the command-line default, so a "dbpath" in
            // appsettings.json overrides "ramdb".
            services.AddSingleton<IConfiguration>(new ConfigurationBuilder().AddCommandLine(new[] { "dbpath=ramdb" }).AddJsonFile("appsettings.json").Build());
            services.AddTransient<IUserSettings, UserSettings>();
            // This provider is used only for the configuration read below; it is built before the
            // API repository is registered.
            var provider = services.BuildServiceProvider();
            // setup a connection string for our SQLite database
            var connectionString = new SqliteConnectionStringBuilder();
            // The comparison is exact and case-sensitive, so any other value selects the
            // healthapp.db3 file.
            if (provider.GetService<IConfiguration>()["dbpath"] == "ramdb")
                connectionString.DataSource = ":memory:";
            else
                connectionString.DataSource = FileAccessHelper.GetLocalFilePath("healthapp.db3");
            BootstrapContext(connectionString.ToString());
            services.AddApiRepository(ApiRepository.AuthorizationType.UserCredentials, ApiRepository.AccessType.Mobile);
            // Rebuilt so StartupProvider also includes the API repository; the configuration
            // instance is shared with the first provider.
            StartupProvider = services.BuildServiceProvider();
            FileSystem.CreateDirectoryPath(AppFileCache);
            // The property is read only for its side effect; the value is discarded.
            _ = CrossConnectivity.Current;
            //Get the till date
            if (Preferences.Get(nameof(ViewModels.Pages.UploadEventsPageViewModel.DateEventsTilllLastUploaded), null) == null)
                Preferences.Set(nameof(ViewModels.Pages.UploadEventsPageViewModel.DateEventsTilllLastUploaded), DateTime.Now.AddMonths(-3).ToLocalTime().ToString());
            
        }

        #endregion
    }
}
