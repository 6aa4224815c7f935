/*
 * Supplies the flyout menu's bindings with values computed fresh on each read from the settings
 * service: device name and IP address, app version, login state and user details, and online mode.
 * The setters of these computed properties ignore the assigned value and only raise
 * PropertyChanged, so assigning to one is how bindings are told to re-read it.
 * UpdatePropertyChange relies on this to refresh the login-dependent values and the online caption
 * together.
 */
using belnetor.Mde.Next.Data.Services;

using System;

using Xamarin.Essentials;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

using AppResources = belnetor.Mde.Next.Resources.AppResources;
using TcpIpHelper = belnetor.Mde.Next.Resources.TcpIpHelper;

namespace belnetor.Mde.Next.Views
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class FlyoutMenuPage : ContentPage
    {
        /// <summary>
        /// The settings service used by this page.
        /// </summary>
        public readonly ISettingsService SettingsService = Startup.ServiceProvider.GetService<ISettingsService>();

        public string DeviceInfo
        {
            get
            {
                return SettingsService.DeviceService.DeviceName() + " (" + TcpIpHelper.GetIpAdress() + ")";
            }
            // The assigned value is discarded; only the change notification matters.
            set { OnPropertyChanged(); }
        }

        public string VersionInfo
        {
            get
            {
                return AppResources.Version + ": " + VersionTracking.CurrentVersion;
            }
            set { OnPropertyChanged(); }
        }

        public string LoginIcon
        {
            get
            {
                return SettingsService.MdeUser == null ? "\uea77" : "\ue9ba";
            }
            set { OnPropertyChanged(); }
        }

        public string LoginCaption
        {
            get
            {
                return SettingsService.MdeUser == null ? AppResources.LogIn : AppResources.LogOff;
            }
            // Assigning this raises notifications for the caption, the icon and both logged-on
            // flags, since all four are derived from whether MdeUser is null.
            set { OnPropertyChanged(); OnPropertyChanged("LoginIcon"); OnPropertyChanged("LoggedOn"); OnPropertyChanged("LoggedOnAndOnline"); }
        }

        public string CurrentUser
        {
            get
            {
                // Null when nobody is logged in; otherwise the user name, followed by a second
                // line with the maintenance-client caption when IstWartungBool is true.
                return SettingsService.MdeUser == null ? null : SettingsService.MdeUser.UserName + (SettingsService.MdeUser.IstWartungBool ? Environment.NewLine + AppResources.CaptionWartungsclient : "");
            }
            set { OnPropertyChanged(); }
        }

        public string CurrentArbeitsplatz
        {
            get
            {
                return SettingsService.MdeUser == null ? null : AppResources.CaptionArbeitsplatz + " " + SettingsService.MdeUser.Arbeitsplatz;
            }
            set { OnPropertyChanged(); }
        }

        public bool LoggedOn
        {
            get
            {
                return SettingsService.MdeUser != null;
            }
            set { OnPropertyChanged(); }
        }

        public bool LoggedOnAndOnline
        {
            get
            {
                // True only when a user is logged in and the service also reports online.
                return SettingsService.MdeUser != null && SettingsService.Online;
            }
            set { OnPropertyChanged(); }
        }

        public string OnlineModeIcon
        {
            get
            {
                return SettingsService.Online ? "\ue63e" : "\ue648";
            }
            set { OnPropertyChanged(); }
        }

        public string OnlineModeCaption
        {
            get
            {
                return SettingsService.Online ? AppResources.Online : AppResources.Offline;
            }
            set { OnPropertyChanged(); }
        }

        /// <summary>
        /// Unlike the other properties, this value is stored in the page rather than derived from
        /// the settings service.
        /// </summary>
        public bool InBelegBereich
        {
            get
            {
                return _inBelegBereich;
            }
            set { _inBelegBereich = value; OnPropertyChanged(); }
        }
        private bool _inBelegBereich = false;

        /// <summary>
        /// The SettingsService field is resolved from Startup.ServiceProvider as the instance is
        /// created, so the provider must be set up before this page is constructed.
        /// </summary>
        public FlyoutMenuPage()
        {
            InitializeComponent();
        }

        public void UpdatePropertyChange()
        {
            // Assigning null runs the LoginCaption setter's four notifications; the value itself
            // is ignored.
            LoginCaption = null;
            OnPropertyChanged(nameof(CurrentUser));
            OnPropertyChanged(nameof(CurrentArbeitsplatz));
            OnPropertyChanged(nameof(OnlineModeCaption));
        }
    }
}
