/*
 * Part of the App class that keeps session settings across sleep and resume, with both handlers
 * working on the shared AppConfiguration. OnSleep copies the user name and sync server and port
 * from the services into it, saves it and disconnects the local database. OnResume writes those
 * values back, resets authentication and reconnects the database.
 */
using belnetor.Extensions.Data;
using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.Models;
using belnetor.Mde.Next.Services.Data;
using belnetor.Mde.Next.Services.Features.Authentication;
using belnetor.Mde.Next.Services.Features.Configuration;
using belnetor.Mde.Next.Services.Features.DataSync;
using belnetor.Mde.Next.Services.Features.DataSync.Handlers;
using belnetor.Mde.Next.Services.Mock;
using Belnetor.Mde.Data;
using Microsoft.Extensions.Hosting;
using System;
using Xamarin.Essentials;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace belnetor.Mde.Next
{
    public partial class App : Application
    {
        #region Konstruktor

        public App(IHost host)
        {
            // Assigned before InitializeComponent and SetupAppConfiguration, so code they run can
            // already read App.Host.
            Host = host;

            // Standard-Initialisierung
            InitializeComponent();

            // App-Konfigurationseinstellungen
            SetupAppConfiguration();
        }
        #endregion

        #region Eigenschaften

        /// <summary>
        /// Static, so it holds the host of the most recently constructed App.
        /// </summary>
        public static IHost Host { get; private set; }
        #endregion

        #region Lebenszyklusmethoden

        /// <summary>
        /// Bei Beendigung der Anwendung und Speicherung von Statusdaten aufgerufen werden.
        /// </summary>
        protected override void OnSleep()
        {
            AppConfiguration appConfiguration = belnetor.Mde.Next.AppConfigurationManager.AppConfiguration;
            // Copied at sleep time so OnResume can put them back into the services.
            appConfiguration.LetzterBenutzer = authService.Benutzername;
            appConfiguration.SyncServer = dataService.Server;
            appConfiguration.SyncPort = dataService.Port;

            AppConfigurationManager.Save();

            // Application EventArgs löschen
            AppConfigurationManager.ApplicationEventArgs = null;

            // The null-conditional skips the disconnect when appDatabase is null.
            appDatabase?.Disconnect();
        }

        /// <summary>
        /// Beim Starten und Fortsetzen einer Anwendung aufgerufen werden.
        /// </summary>
        protected override void OnResume()
        {
            authService.Benutzername = belnetor.Mde.Next.AppConfigurationManager.AppConfiguration.LetzterBenutzer; ;
            // The user name is restored but the flag is cleared, so a resumed session starts
            // unauthenticated.
            authService.Authentifiziert = false;

            dataService.Server = belnetor.Mde.Next.AppConfigurationManager.AppConfiguration.SyncServer;
            dataService.Port = belnetor.Mde.Next.AppConfigurationManager.AppConfiguration.SyncPort;

            // Pairs with the Disconnect in OnSleep and reopens the database at the local data
            // path.
            appDatabase?.Connect(Paths.LocalDataPath());
        }
        #endregion
    }
}
