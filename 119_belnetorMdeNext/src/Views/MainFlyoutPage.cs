/*
 * Hosts the app's main flyout: it wires the buttons and tap areas of the embedded menu page to
 * handlers that either replace the Detail navigation stack or push pages onto it. The constructor
 * resolves settings and dialog services from the static Startup provider, subscribes the menu
 * events and registers PerformLogout as the inactivity action. It then shows LoginPage if a
 * database is defined and SettingsPage otherwise. LookUpDetailPage is the only place here that
 * assigns Detail; it clears the menu captions each time, and for the two Beleg overview page types
 * it can open favourites automatically.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Net.Http;
using System.Threading.Tasks;
using Microsoft.Extensions.DependencyInjection;
using Xamarin.Forms;
using belnetor.Mde.Next.Builders;
using belnetor.Mde.Next.Controls;
using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.Data.Services;
using belnetor.Mde.Next.DataProviders;
using belnetor.Mde.Next.Resources;
using belnetor.Mde.Next.Services;
using belnetor.Mde.Next.ViewModels;

namespace belnetor.Mde.Next.Views
{
    [Xamarin.Forms.Xaml.XamlCompilation(Xamarin.Forms.Xaml.XamlCompilationOptions.Compile)]
    public partial class MainFlyoutPage : FlyoutPage
    {
        #region Fields
        /// <summary>
        /// Resolved once in the constructor; several handlers resolve ISettingsService from the
        /// provider again instead of using this field.
        /// </summary>
        private readonly ISettingsService _settingsService;
        private readonly IDialogService _dialogSrv;
        #endregion

        #region Properties
        /// <summary>
        /// Exposes the XAML-named menu page so handlers and pages opened from here can update its
        /// captions.
        /// </summary>
        public FlyoutMenuPage MenuPage 
        {
             get => this.flyoutPage;
        }
        #endregion

        #region Constructors
        public MainFlyoutPage()
        {
            InitializeComponent();

            // The static Startup.ServiceProvider must be built before this page is constructed,
            // because nothing is injected.
            _settingsService = Startup.ServiceProvider.GetService<ISettingsService>();
            _dialogSrv = Startup.ServiceProvider.GetService<IDialogService>();
            // Settings and Login share one handler, which creates the target page from the menu
            // item's TargetType.
            flyoutPage.Settings.Clicked += OnNavMenuItemClicked;
            flyoutPage.Login.Clicked += OnNavMenuItemClicked;
            flyoutPage.Sync.Clicked += Sync_Clicked;
            flyoutPage.onlineMode.Clicked += OnlineMode_Clicked;
            flyoutPage.Favourites.Clicked += async (s, e) => {
                await Favourites_ClickedAsync();
            };
            flyoutPage.AuskunftBestand.Clicked += async (s, e) => {
                await AuskunftBestand_ClickedAsync ();
            };
            flyoutPage.ChangeArbeitsplatz.Clicked += async (s, e) => {
                await ChangeArbeitsplatz_ClickedAsync ();
            };

            // On UWP the menu always overlays the content as a popover instead of using the
            // platform's default layout.
            if (Device.RuntimePlatform == "UWP")
            {
                FlyoutLayoutBehavior = FlyoutLayoutBehavior.Popover;
            }
            // The logout action is set only when the running App has a UserActivityService;
            // otherwise no inactivity logout is wired.
            if (App.Current as App is App app && app.UserActivityService != null)
            {
                // Konfiguriere die Abmelde-Aktion für den UserActivityService
                app.UserActivityService.TimeoutAction = PerformLogout;
            }

            Page page;
            if (_settingsService.IsDatabaseDefined())
            {
                page = new LoginPage(this);
            }
            else
            {
                page = new SettingsPage(this);
            }
            // LookUpDetailPage contains no await, so it runs to completion synchronously and
            // GetResult returns at once; Detail exists before the handlers below can read
            // Detail.Navigation.
            LookUpDetailPage(page).GetAwaiter().GetResult();

            flyoutPage.IstBelege.Clicked += async (s, e) => {
                this.IsPresented = false;

                // Detail.Navigation is read at click time, so this uses whichever NavigationPage
                // LookUpDetailPage installed last.
                var bbDp = new MdeBelegDataProvider(Detail.Navigation);
                await bbDp.ShowErfassteBelege();
            };

            // UserSettings and Language are tap targets, not buttons; both push UserSettingsPage
            // and differ only in the bool flag. The callback lets that page refresh the menu's
            // bindings.
            TapGestureRecognizer tapUserGestureRecognizer = new TapGestureRecognizer();
            tapUserGestureRecognizer.Tapped += async (sender, e) =>
            {
                IsPresented = false; // Zum Beispiel das FlyoutMenu ausblenden
                await Detail.Navigation.PushAsync(new UserSettingsPage(Detail.Navigation, true, () => flyoutPage.UpdatePropertyChange()));
            };
            flyoutPage.UserSettings.GestureRecognizers.Add(tapUserGestureRecognizer);
            TapGestureRecognizer tapLanguageGestureRecognizer = new TapGestureRecognizer();
            tapLanguageGestureRecognizer.Tapped += async (sender, e) =>
            {
                IsPresented = false; // Zum Beispiel das FlyoutMenu ausblenden
                await Detail.Navigation.PushAsync(new UserSettingsPage(Detail.Navigation, false, () => flyoutPage.UpdatePropertyChange()));
            };
            flyoutPage.Language.GestureRecognizers.Add(tapLanguageGestureRecognizer);
        }
        #endregion    

        #region Events handler
        /// <summary>
        /// Loads the favourite Belegarten for the current Mandant, user and Arbeitsplatz and pushes
        /// a BelegartPage whose tap callback starts the builder workflow for the chosen entry.
        /// </summary>
        public async Task Favourites_ClickedAsync()
        {
            var sett = Startup.ServiceProvider.GetService<ISettingsService>();
            var belegarten = MdeBelegartenData.GetFavourites(sett.LocalConnection, null, sett.Mandant, sett.MdeUser.UserName, sett.MdeUser.Arbeitsplatz);
            // The list may be non-empty and still hold only non-User favourites; in that case the
            // info is shown and nothing is pushed. Returning here skips IsPresented = false, so
            // the menu stays open.
            if (!belegarten.Any(a => a.Favoriten.Exists(f => f.Typ == FavoritTyp.User)))
            {
                MdeBaseViewModel mdeBaseViewModel = new MdeBaseViewModel(Detail.Navigation);
                mdeBaseViewModel.ShowInfo(AppResources.InfoNoFavourites);
                return;
            }

            BelegartPage page = new BelegartPage(belegarten.ToList())
            {
                BelegartBereich = AppResources.Favourites,
                BelegartTapped = async (MdeBelegartenItem belegart) =>
                {
                    try
                    {
                        if (belegart != null)
                        {
                            // The tapped item is reloaded from the local database by Kennzeichen,
                            // filtered by the selected connection's ManId, so the workflow starts
                            // from current data. If it is not found, the tap does nothing.
                            belegart = MdeBelegartenData.Get(sett.LocalConnection, null, new Dictionary<string, object>
                                    {
                                        { "Kennzeichen", belegart.Kennzeichen },
                                        { "Mandant", sett.SelectedConnection.ManId }
                                    }).FirstOrDefault();
                            if (null == belegart)
                                return;
                            // Tests bit 8 as a flag, so other bits may also be set. For example,
                            // 12 (8|4) loads the article list, while 4 does not.
                            if (null != belegart && (belegart.MengenVorschlagModus & 8) != 0)
                            {
                                // Falls modale Artikelauswahl gewünscht 
                                belegart.Artikeln.Clear();
                                var baDp = new BelegartenArtikelDataProvider (Navigation);
                                belegart.Artikeln.AddRange(await baDp.Get (belegart.Kennzeichen) as IEnumerable<MdeBelegartenArtikelItem>);
                            }

                            MdeBelegBuilderBase builder = MdeBuilderFactory.GetMdeBuilder(Detail.Navigation, belegart);

                            // Prepare is awaited fully before StartWorkflow runs.
                            await builder.Prepare();
                            await builder.StartWorkflow();
                        }
                    }
                    catch (Extensions.Http.NoConnectionException nex)
                    {
                        MdeBaseViewModel mdeBaseViewModel = new MdeBaseViewModel(Detail.Navigation);
                        mdeBaseViewModel.ShowError(AppResources.ErrorNoConnection);
                    }
                    catch (NotImplementedException ex)
                    {
                        MdeBaseViewModel mdeBaseViewModel = new MdeBaseViewModel(Detail.Navigation);
                        mdeBaseViewModel.ShowError(ex.Message);
                    }
                    catch (Exception ex)
                    {
                        MdeBaseViewModel mdeBaseViewModel = new MdeBaseViewModel(Detail.Navigation);
                        mdeBaseViewModel.ShowError(ex.Message);

                    }
                }
            };

            IsPresented = false;
            await Detail.Navigation.PushAsync(page);
        }
        /// <summary>
        /// Closes the menu and pushes the stock-information page, using the user name as subtitle.
        /// MdeUser must be set here.
        /// </summary>
        public async Task AuskunftBestand_ClickedAsync()
        {
            IsPresented = false;
            AuskunftBestandPage page = new AuskunftBestandPage(new AuskunftBestandViewModel(Detail.Navigation)
            {
                Title = AppResources.AuskunftBestand,
                Subtitle = _settingsService.MdeUser.UserName,
            });
            await Detail.Navigation.PushAsync(page);
        }

        public async Task ChangeArbeitsplatz_ClickedAsync()
        {
            IsPresented = false;
            // A null result means the selection was cancelled, and the current Arbeitsplatz is
            // kept.
            var ap = await new MdeArbeitsplaetzeDataProvider(Detail.Navigation).SelectArbeitsplatz();
            if (null == ap)
                return;

            var sett = Startup.ServiceProvider.GetService<ISettingsService>();
            // Sets both the active user's Arbeitsplatz and LastArbeitsplatz to the chosen value.
            sett.MdeUser.Arbeitsplatz = ap.Arbeitsplatz;
            sett.LastArbeitsplatz = ap.Arbeitsplatz;

            // This is the same empty assignment that LookUpDetailPage makes to this caption.
            MenuPage.CurrentArbeitsplatz = "";
        }

        private void OnlineMode_Clicked(object sender, EventArgs e)
        {
            this.IsPresented = false;
            var mde = new MdeBaseViewModel(Navigation);
            // The command is executed only if the view model provides one.
            mde.OfflineInfoCommand?.Execute (null);
        }

        /// <summary>
        /// Because this handler is async void, the catch blocks stop exceptions from reaching the
        /// dispatcher. Both show only the message text.
        /// </summary>
        private async void Sync_Clicked(object sender, EventArgs e)
        {
            try
            {
                var settingsService = Startup.ServiceProvider.GetService<ISettingsService>();
                // When neither a database nor a host is configured, the settings page replaces the
                // stack and no sync is attempted.
                if (!settingsService.IsDatabaseDefined() && !settingsService.IsHostDefined())
                {
                    await LookUpDetailPage(new SettingsPage(this));
                    return;
                }
                var mde = new MdeBaseViewModel(Navigation);
                await mde.SyncDatabase(false);
            }
            catch (HttpRequestException hex)
            {
                var mde = new MdeBaseViewModel(Navigation);
                mde.ShowError(hex.Message);
            }
            catch (Exception ex)
            {
                var mde = new MdeBaseViewModel(Navigation);
                mde.ShowError(ex.Message);
            }
        }
        #endregion

        #region Methods
        /// <summary>
        /// Resets every menu caption and replaces Detail with a new NavigationPage, which drops the
        /// previous stack. Both color keys must exist in the application resources, or the lookup
        /// throws.
        /// </summary>
        public async Task LookUpDetailPage(Page page)
        {
            this.MenuPage.LoginCaption = "";
            this.MenuPage.CurrentUser = "";
            this.MenuPage.CurrentArbeitsplatz = "";
            this.MenuPage.OnlineModeCaption = "";
            this.MenuPage.OnlineModeIcon = "";
            this.MenuPage.LoggedOnAndOnline = true;
            this.MenuPage.DeviceInfo = "";
            this.MenuPage.VersionInfo = "";

            Detail = new NavigationPage(page)
            {
                BarBackgroundColor = (Color)Application.Current.Resources["NavigationBarColor"],
                BarTextColor = (Color)Application.Current.Resources["NavigationBarTextColor"]
            };
            // Only for these two page types, the bar color is reset and favourites open when at
            // least one favourite exists of any type.
            if (page is BelegBereichPage || page is BelegartenAnzeigeGruppePage)
            {
                var settingsService = Startup.ServiceProvider.GetService<ISettingsService>();
                var mde = new MdeBaseViewModel(Navigation);
                mde.ChangeBarBackgroundColor (null);
                var favBelArten = MdeBelegartenData.GetFavourites(settingsService.LocalConnection, null, settingsService.Mandant, settingsService.MdeUser.UserName, settingsService.MdeUser.Arbeitsplatz);
                if (favBelArten.Any())
                {
                    // Deferred with BeginInvokeOnMainThread so the favourites page is pushed onto
                    // the new Detail after the current call returns. If all favourites are of a
                    // non-User type, only the no-favourites info appears.
                    this.Dispatcher.BeginInvokeOnMainThread(async () => await Favourites_ClickedAsync());
                }
            }
        }

        /// <summary>
        /// Responds only to FlyoutMenuItem senders. Without a defined database, SandBoxPage is the
        /// only reachable target.
        /// </summary>
        private async void OnNavMenuItemClicked(object sender, EventArgs e)
        {
            if (sender is FlyoutMenuItem item)
            {
                if (!_settingsService.IsDatabaseDefined() && item.TargetType != typeof(SandBoxPage))
                    return;

                if (item.TargetType == typeof(LoginPage))
                {
                    // Check if last BelegPositionErfassung is busy when user wants to go LoginPage
                    try
                    {
                        // Before switching to LoginPage, an open position-entry page is asked to
                        // cancel its Beleg. A false result means the user kept it, and navigation
                        // stops.
                        Page erfassungPage = ((NavigationPage)Detail).Pages.FirstOrDefault(a => a.GetType() == typeof(ErfassungPositionenPage));
                        if (null != erfassungPage)
                        { 
                            PositionErfassungViewModel vm = erfassungPage.BindingContext as PositionErfassungViewModel;
                            var res = await vm.MdeBuilder.CancelBeleg(false);
                            if (!res)
                                return;
                        }    
                    }
                    catch (Exception e2)
                    {
                    }
                }

                // Each TargetType needs a public constructor taking this MainFlyoutPage, or
                // CreateInstance throws.
                await LookUpDetailPage((Page)Activator.CreateInstance(item.TargetType, new[] { this }));

                IsPresented = false;
            }
        }
        /// <summary>
        /// Runs as the inactivity timeout action; the modes decide whether to skip, ask or force
        /// the logout.
        /// </summary>
        private async Task PerformLogout()
        {
            try
            {
                // Falls back to Deactivated when the settings service, the user or the mode is
                // null. The Deactivated case only resets the timer.
                var abmeldeModus = _settingsService?.MdeUser?.AutoAbmeldungModus?? AutoAnmeldungModusEnum.Deactivated;
                var curPage = ((Detail as NavigationPage).CurrentPage).GetType();
                // On LoginPage or SettingsPage there is nobody to log out, so the timer restarts
                // instead.
                if (curPage == typeof(LoginPage) || 
                    curPage == typeof(SettingsPage) ||
                    abmeldeModus == AutoAnmeldungModusEnum.Deactivated)
                {
                    (App.Current as App).UserActivityService.ResetTimer();
                    return;
                }   
                if (abmeldeModus == AutoAnmeldungModusEnum.Confirmation)
                {
                    var reply = await _dialogSrv.ShowConfirmationDialogAsync(belnetor.Mde.Next.Resources.AppResources.AutoLogOffConfirm);
                    // Declining keeps the session and restarts the timer; accepting continues
                    // without resetting the timer here.
                    if (!reply)
                    {
                        (App.Current as App).UserActivityService.ResetTimer();
                        return;    
                    }
                }
                Page erfassungPage = ((NavigationPage)Detail).Pages.FirstOrDefault(a => a.GetType() == typeof(ErfassungPositionenPage));
                if (null != erfassungPage)
                { 
                    PositionErfassungViewModel vm = erfassungPage.BindingContext as PositionErfassungViewModel;
                    if (vm?.MdeBuilder != null)
                        await vm.MdeBuilder.CancelBeleg(true);
                }    
                
                _settingsService.MdeUser = null; // Clear the logged-in user
                await LookUpDetailPage(new LoginPage(this));
                // In Force mode the info is shown after LoginPage is already installed, so it
                // appears over the login screen.
                if (abmeldeModus == AutoAnmeldungModusEnum.Force)
                {
                    var mde = new MdeBaseViewModel(Navigation);
                    mde.ShowInfo(belnetor.Mde.Next.Resources.AppResources.AutoLogOffForce);
                }
            }
            catch (Exception ex)
            {
                Debug.WriteLine("Error during logout: " + ex.Message);
                // The user is cleared even on failure, but if the error came before
                // LookUpDetailPage, the current page stays on screen.
                _settingsService.MdeUser = null;
            }
        }    
        #endregion
    }
}
