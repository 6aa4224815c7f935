/*
 * Drives the running app through the jobs a user does: badge and password login, logout, idle
 * log-off, workstation switch, password change, favourites, user settings and the locked device
 * settings. All tests share one started app through the "app" collection fixture. Most of them put
 * the app back to mde1 on workstation AP1 on the document-type list in a finally block, usually
 * with Login(await Logout()). The helpers press menu entries or run view-model commands, then wait
 * for the page that follows with app.WaitFor. Results are checked by querying the server through
 * app.Server() and the device database through the settings service's local connection.
 */
using System.Collections;
using System.IO;
using belnetor.Mde.Next;
using belnetor.Mde.Next.Controls;
using belnetor.Mde.Next.Data.Services;
using belnetor.Mde.Next.Headless;
using Microsoft.Extensions.DependencyInjection;
using Plugin.NFC;
using Xamarin.Forms;

namespace MdeNextApp.Tests
{
    /// <summary>Login/logout, password, favourites, user and device settings as a person works them on the started app.</summary>
    [Collection("app")]
    public class UserJobTests(AppFixture app)
    {
        /// <summary>
        /// This is resolved from Startup.ServiceProvider on every access instead of being held in a
        /// field.
        /// </summary>
        static ISettingsService SettingsService => Startup.ServiceProvider.GetService<ISettingsService>();
        /// <summary>
        /// The cast throws if MainPage is not a MainFlyoutPage, so Logout and the menu helpers need
        /// the app to be showing the flyout.
        /// </summary>
        MainFlyoutPage Flyout => (MainFlyoutPage)app.App.MainPage;

        // The menu's "login" entry: leaves the user's pages for the login page.
        async Task<LoginPageViewModel> Logout()
        {
            // SendClicked raises the button's Clicked event as a tap would, so the app's own
            // logout path runs.
            Flyout.MenuPage.Login.SendClicked();
            // The view model is taken from the page's BindingContext, so callers can set its
            // fields and run its commands directly.
            var vm = (LoginPageViewModel)(await app.WaitFor<LoginPage>()).BindingContext;
            await Task.Delay(500);   // the page fills in the last user and workstation
            return vm;
        }

        /// <summary>
        /// The defaults are the baseline user that the finally blocks return to. The method
        /// completes only once BelegartPage appears, so the caller continues on the document-type
        /// list.
        /// </summary>
        async Task Login(LoginPageViewModel vm, string user = "mde1", string password = "geheim")
        {
            vm.UserName = user;
            vm.Password = password;
            // The workstation is AP1 for every user, including usr2 and usr4.
            vm.Arbeitsplatz = "AP1";
            await vm.LoginCommand.ExecuteAsync();
            await app.WaitFor<BelegartPage>();
        }

        // Switches the second tile group on the server and brings it to the device (menu "sync").
        async Task SwitchTileGroup(bool on)
        {
            // Active is written as -1 for on and 0 for off. For example, on = true stores -1 in
            // row 91, and the loop below waits for the same -1 to arrive locally.
            using (var server = app.Server())
                server.Execute("update abaMdeBelegartenAnzeigeGruppen set Aktiv = @aktiv where ID = 91", new { aktiv = on ? -1 : 0 });
            // The server change reaches the device only through the menu's sync, so the local row
            // is polled afterwards.
            Flyout.MenuPage.Sync.SendClicked();
            // The local row is checked up to 100 times, 100 ms apart (about 10 s). The method
            // returns at the first match and otherwise throws TimeoutException("sync").
            for (var i = 0; i < 100; i++)
            {
                // Each attempt opens and disposes its own local connection.
                using (var local = SettingsService.LocalConnection)
                    if (local.QuerySingle<int>("select Aktiv from abaMdeBelegartenAnzeigeGruppen where ID = 91") == (on ? -1 : 0)) return;
                await Task.Delay(100);
            }
            throw new System.TimeoutException("sync");
        }

        /// <summary>
        /// A badge for usr1 logs in without a password, restores the stored capture without an
        /// error message, records usr1 as the device's user on the server and shows the two tile
        /// groups.
        /// </summary>
        [Fact]
        public async Task BadgeLogsTheUserInToItsTileGroupsAndRegistersTheDevice()
        {
            // an interrupted capture of usr1 lies on the device: the login reads it and builds its document type's workflow
            File.WriteAllText(Path.Combine(app.DataDir, "device", "usr1CurrentBeleg.txt"), "{\"MdeBelegkennzeichen\":\"UM\"}");
            // The group is switched on while still logged in, because the sync runs from the
            // flyout menu.
            await SwitchTileGroup(true);
            await Logout();
            var messages = Xamarin.CommunityToolkit.Extensions.VisualElementExtension.Messages;
            // The current message count is kept so that only messages added by the badge login are
            // examined below.
            var before = messages.Count;
            try
            {
                Assert.True(HeadlessPlatform.NfcReader.PresentTag(new TagInfo("04A1B2C3", "CARD-USR1")));
                var tiles = await app.WaitFor<BelegartenAnzeigeGruppePage>();
                // The wait is up to 5 s for the first new message, plus 300 ms so that later
                // messages also arrive before the check.
                for (var i = 0; i < 50 && messages.Count == before; i++) await Task.Delay(100);   // the login's sync, then the restore
                await Task.Delay(300);
                // A message whose background is the "Error" resource colour would mean the sync or
                // the restore failed.
                Assert.DoesNotContain(messages.Skip(before), m => m.BackgroundColor == (Color)Application.Current.Resources["Error"]);
                Assert.Equal("usr1", SettingsService.MdeUser.UserName);
                using (var server = app.Server())
                    Assert.Equal("usr1", server.QuerySingle<string>("select Bearbeiter from abaMDEGeraete where MachineID = 'HEADLESS-01'"));

                var buttons = tiles.FindByName<Grid>("AnzeigeGruppeGrid").Children.OfType<BelegBereichButton>().ToList();
                // There are two buttons because group 91 was switched on above.
                Assert.Equal(2, buttons.Count);
                buttons.Single(b => b.TitleText == "Versand").TappedCommand.Execute(null);
                var types = await app.WaitFor<BelegartPage>();
                // The Versand tile leads to a list holding only the document type USR.
                Assert.Equal(new[] { "USR" }, ((IEnumerable)types.FindByName<ListView>("ListBelegart").ItemsSource).Cast<BelegartViewItem>().Select(i => i.Belegart.Kennzeichen));
            }
            finally
            {
                // Cleanup removes the capture file, switches the group off while usr1 is still
                // logged in, then returns to mde1.
                File.Delete(Path.Combine(app.DataDir, "device", "usr1CurrentBeleg.txt"));
                await SwitchTileGroup(false);
                await Login(await Logout());
            }
        }

        /// <summary>
        /// The card of usr4 only fills in the user name. The app stays on the login page with no
        /// user until the password is typed.
        /// </summary>
        [Fact]
        public async Task BadgeWithoutAutoLoginAsksForThePassword()
        {
            var login = await Logout();
            try
            {
                HeadlessPlatform.NfcReader.PresentTag(new TagInfo("04D5E6", "CARD-USR4"));
                // A fixed delay is used because no page is expected to open, so there is nothing
                // to wait for.
                await Task.Delay(500);
                Assert.IsType<LoginPage>(app.Top);
                Assert.Equal("usr4", login.UserName);
                Assert.Null(SettingsService.MdeUser);

                login.Password = "pw-usr4";
                await login.LoginCommand.ExecuteAsync();
                await app.WaitFor<BelegartPage>();
                Assert.Equal("usr4", SettingsService.MdeUser.UserName);
            }
            finally { await Login(await Logout()); }
        }

        /// <summary>
        /// The badge login of usr1 starts an idle timer. Firing that timer by hand logs the user
        /// off and shows the forced log-off text.
        /// </summary>
        [Fact]
        public async Task IdleUserIsLoggedOffByForce()
        {
            await Logout();
            HeadlessPlatform.NfcReader.PresentTag(new TagInfo("04A1B2C3", "CARD-USR1"));
            await app.WaitFor<BelegartPage>();
            Assert.Equal(1, SettingsService.MdeUser.LogOffMinutes);   // the timer the login started

            // TimeoutAction is called directly, so the test does not wait the one minute.
            await app.App.UserActivityService.TimeoutAction();   // the idle timer runs out
            var login = (LoginPageViewModel)(await app.WaitFor<LoginPage>()).BindingContext;
            Assert.Null(SettingsService.MdeUser);
            // AppFixture.Shown collects the shown texts. The expected text is the localized
            // "AutoLogOffForce" entry.
            Assert.Contains(Xamarin.CommunityToolkit.Helpers.LocalizationResourceManager.Current["AutoLogOffForce"], AppFixture.Shown);
            await Task.Delay(500);
            // This test has no finally, so it logs mde1 back in here.
            await Login(login);
        }

        [Fact]
        public async Task IdleUserWhoDeclinesStaysLoggedOn()
        {
            var login = await Logout();
            try
            {
                await Login(login, "usr4", "pw-usr4");
                // TimeoutAction is started but not awaited, because it waits for the user's answer
                // to its dialog.
                var timeout = app.App.UserActivityService.TimeoutAction();
                // The popup stack is polled for up to 5 s until a DialogBasePopUpPage is on top.
                // Then "No" is chosen.
                for (var i = 0; i < 50 && !(Rg.Plugins.Popup.Services.PopupNavigation.Instance.PopupStack.LastOrDefault() is DialogBasePopUpPage); i++)
                    await Task.Delay(100);
                ((DialogBasePopUpPage)Rg.Plugins.Popup.Services.PopupNavigation.Instance.PopupStack.Last()).NoCommand.Execute(null);
                // The timeout task finishes only after the answer. The user and the page stay
                // unchanged.
                await timeout;
                Assert.IsType<BelegartPage>(app.Top);
                Assert.Equal("usr4", SettingsService.MdeUser.UserName);
            }
            finally { await Login(await Logout()); }
        }

        [Fact]
        public async Task WorkstationIsSwitchedFromTheMenu()
        {
            // The switch is started but not awaited, because it waits for a choice in the picker
            // that app.Pick answers.
            var switching = Flyout.ChangeArbeitsplatz_ClickedAsync();
            await app.Pick<MdeArbeitsplatzItem>(a => a.Arbeitsplatz == "USR-AP2");
            await switching;
            try
            {
                Assert.Equal("USR-AP2", SettingsService.MdeUser.Arbeitsplatz);
                // The last workstation is stored as well as the user's current one.
                Assert.Equal("USR-AP2", SettingsService.LastArbeitsplatz);
            }
            finally
            {
                switching = Flyout.ChangeArbeitsplatz_ClickedAsync();
                await app.Pick<MdeArbeitsplatzItem>(a => a.Arbeitsplatz == "AP1");
                await switching;
            }
            // This check is outside the try block, so it tests that the restore to AP1 worked.
            Assert.Equal("AP1", SettingsService.MdeUser.Arbeitsplatz);
        }

        [Fact]
        public async Task ChangedPasswordIsStoredOnTheServerAndLogsIn()
        {
            // usr2 changes their password from the login page, and afterwards logs in with the new
            // one.
            var login = await Logout();
            try
            {
                login.UserName = "usr2";
                await login.ChangePasswordCommand.ExecuteAsync();
                await app.WaitFor<ChangePasswordPage>();
                login.Password = "alt-usr2";
                // The new password and its repeat are set equal here, so the submit goes through.
                login.NewPassword = login.ConfirmNewPassword = "neu-usr2";
                await login.SubmitNewPasswordCommand.ExecuteAsync();
                // A successful change returns to the login page, where the server already holds
                // the new value.
                await app.WaitFor<LoginPage>();
                using (var server = app.Server())
                    Assert.Equal("neu-usr2", server.QuerySingle<string>("select Password from abaMdeUser where UserName = 'usr2'"));

                await Login(login, "usr2", "neu-usr2");
                Assert.Equal("usr2", SettingsService.MdeUser.UserName);
            }
            finally { await Login(await Logout()); }
        }

        [Fact]
        public async Task PasswordIsNotChangedWhenTheRepeatDiffers()
        {
            // When the repeat differs, the app stays on ChangePasswordPage and the server keeps
            // pw-usr4.
            var login = await Logout();
            login.UserName = "usr4";
            await login.ChangePasswordCommand.ExecuteAsync();
            await app.WaitFor<ChangePasswordPage>();
            login.Password = "pw-usr4";
            login.NewPassword = "neu-1";
            login.ConfirmNewPassword = "neu-2";
            await login.SubmitNewPasswordCommand.ExecuteAsync();
            Assert.IsType<ChangePasswordPage>(app.Top);
            using (var server = app.Server())
                Assert.Equal("pw-usr4", server.QuerySingle<string>("select Password from abaMdeUser where UserName = 'usr4'"));
            // The change page is popped by hand to get back to the login page before logging in
            // again.
            await app.Top.Navigation.PopAsync();
            await Login(login);
        }

        [Fact]
        public async Task FavouriteIsAddedShownAndRemoved()
        {
            var types = await app.WaitFor<BelegartPage>();
            var list = types.FindByName<ListView>("ListBelegart");
            var um = ((IEnumerable)list.ItemsSource).Cast<BelegartViewItem>().Single(i => i.Belegart.Kennzeichen == "UM");
            // A cell is built from the list's ItemTemplate and bound to the UM item. Its first
            // context action is then activated, which opens FavoritPage for UM.
            async Task<FavoritViewModel> OpenFavourite()
            {
                var cell = (ViewCell)list.ItemTemplate.CreateContent();
                cell.BindingContext = um;
                ((IMenuItemController)cell.ContextActions[0]).Activate();   // the row's context menu entry
                return (FavoritViewModel)(await app.WaitFor<FavoritPage>()).BindingContext;
            }
            // QuerySingleOrDefault gives null when mde1 has no favourite row for UM, which is what
            // the delete check expects.
            string Saved() { using var server = app.Server(); return server.QuerySingleOrDefault<string>("select Matchcode from abaMdeBelegartenUserFavoriten where UserName = 'mde1' and Kennzeichen = 'UM'"); }

            var fav = await OpenFavourite();
            fav.Favorit.Matchcode = "Mein UM";
            fav.SaveCommand.Execute(null);
            await app.WaitFor<BelegartPage>();
            // The short delay lets the save reach the server after the app has navigated back.
            await Task.Delay(300);
            Assert.Equal("Mein UM", Saved());

            await Flyout.Favourites_ClickedAsync();
            var favourites = await app.WaitFor<BelegartPage>();
            // The favourites menu pushes a second BelegartPage instance that lists only UM.
            Assert.NotSame(types, favourites);
            Assert.Equal(new[] { "UM" }, ((IEnumerable)favourites.FindByName<ListView>("ListBelegart").ItemsSource).Cast<BelegartViewItem>().Select(i => i.Belegart.Kennzeichen));
            await favourites.Navigation.PopAsync();

            fav = await OpenFavourite();
            // Deleting the favourite removes the server row, so Saved() returns null.
            fav.DeleteCommand.Execute(null);
            await app.WaitFor<BelegartPage>();
            await Task.Delay(300);
            Assert.Null(Saved());
        }

        [Fact]
        public async Task UserSettingsStoreLanguageAndBadge()
        {
            var login = await Logout();
            await Login(login, "usr3", "pw-usr3");
            try
            {
                // This menu entry reacts through its first gesture recognizer, not a Clicked
                // event, so that recognizer is tapped.
                var tap = (TapGestureRecognizer)Flyout.MenuPage.UserSettings.GestureRecognizers[0];
                tap.SendTapped(Flyout.MenuPage.UserSettings);
                var vm = (UserSettingsPageViewModel)(await app.WaitFor<UserSettingsPage>()).BindingContext;
                // The language command opens a picker and waits until app.Pick chooses "en".
                var choose = vm.GetLanguageCommand.ExecuteAsync();
                await app.Pick<Language>(l => l.Code == "en");
                await choose;
                await Task.Delay(200);
                // The badge is presented while the settings page is open. The server afterwards
                // holds it as "card-usr3", lower case, not as the tag's "CARD-USR3".
                Assert.True(HeadlessPlatform.NfcReader.PresentTag(new TagInfo("0A0B0C", "CARD-USR3")));
                vm.SaveCommand.Execute(null);
                await app.WaitFor<BelegartPage>();
                await Task.Delay(300);

                // The using declaration keeps the connection open until the end of the try block.
                using var server = app.Server();
                var row = server.QuerySingle("select Sprache, Kartennummer from abaMdeUser where UserName = 'usr3'");
                Assert.Equal(("en", "card-usr3"), ((string)row.Sprache, (string)row.Kartennummer));
            }
            finally { await Login(await Logout()); }
        }

        async Task<SettingsPageViewModel> OpenSettings()
        {
            Flyout.MenuPage.Settings.SendClicked();
            return (SettingsPageViewModel)(await app.WaitFor<SettingsPage>()).BindingContext;
        }

        // Taps the lock symbol of the settings page; with a password page opening, returns its view model.
        async Task<(Task tap, SettingsPasswordViewModel vm)> TapLock(SettingsPageViewModel settings)
        {
            // The command is started and checked at once. When it has already completed, no
            // password page opened (as when locking), and the view model is null. Otherwise the
            // password page's view model is returned, and the caller awaits the tap after
            // submitting.
            var tap = settings.UnlockSettingsCommand.ExecuteAsync();
            if (tap.IsCompleted) return (tap, null);
            return (tap, (SettingsPasswordViewModel)(await app.WaitFor<SettingsPasswordPage>()).BindingContext);
        }

        [Fact]
        public async Task SettingsPasswordLocksTheDeviceSettings()
        {
            var settings = await OpenSettings();
            try
            {
                // With no settings password yet, the first tap asks for a new one and unlocks.
                var (tap, pw) = await TapLock(settings);   // no password yet: the page asks for a new one
                pw.NewPassword = pw.ConfirmNewPassword = "set-usr";
                await pw.SubmitNewPasswordCommand.ExecuteAsync();
                await tap;
                Assert.False(settings.Locked);
                using (var server = app.Server())
                    Assert.NotEqual("set-usr", server.QuerySingle<string>("select Value from abaSysConfig where Tree = 'mdenext' and Token = 'config' and Property = 'settings'"));

                // A tap while unlocked locks at once without a page, so only the tap is awaited.
                await (await TapLock(settings)).tap;
                Assert.True(settings.Locked);

                (tap, pw) = await TapLock(settings);
                pw.Password = "falsch";
                await pw.SubmitNewPasswordCommand.ExecuteAsync();
                // A wrong password leaves the password page on top and the settings locked.
                Assert.IsType<SettingsPasswordPage>(app.Top);
                pw.Password = "set-usr";
                await pw.SubmitNewPasswordCommand.ExecuteAsync();
                await tap;
                Assert.False(settings.Locked);
            }
            finally
            {
                await (await TapLock(settings)).tap;   // locks again; the password is taken away as a person does it
                var (tap, pw) = await TapLock(settings);
                // Change mode is entered before the current password is submitted. The test checks
                // only that the settings end unlocked.
                pw.ChangePasswordCommand.Execute(null);
                pw.Password = "set-usr";
                await pw.SubmitNewPasswordCommand.ExecuteAsync();
                await tap;
                Assert.False(settings.Locked);
                await Login(await Logout());
            }
        }

        [Fact]
        public async Task OpeningTheSettingsKeepsTheLastLoginForTheLoginPage()
        {
            // Opening the settings must not clear the stored last user and workstation that the
            // login page shows.
            await OpenSettings();
            var login = await Logout();
            try { Assert.Equal(("mde1", "AP1"), (login.UserName, login.Arbeitsplatz)); }
            finally { await Login(login); }
        }

        [Fact]
        public async Task DroppedDatabaseIsDownloadedAgain()
        {
            var settings = await OpenSettings();
            var drop = settings.DropDatabaseCommand.ExecuteAsync();
            // Dropping the database asks for confirmation, which AppFixture.ConfirmYes answers
            // before the drop completes.
            await AppFixture.ConfirmYes();
            await drop;
            Assert.False(File.Exists(app.LocalDatabase));

            // The sync downloads the database again. The app then shows the login page, so the
            // test logs in from there.
            await settings.SyncDatabaseCommand.ExecuteAsync();
            Assert.True(File.Exists(app.LocalDatabase));
            await Login((LoginPageViewModel)(await app.WaitFor<LoginPage>()).BindingContext);
        }

        [Fact]
        public async Task GoingOnlineAsksWhenTheServerIsNotReachable()
        {
            var page = await OpenSettings();
            var online = app.Top.FindByName<Switch>("OnlineSwitch");
            // The working port is kept so that it can be restored afterwards.
            var port = page.Port;
            try
            {
                online.IsToggled = false;
                page.Port = 9;   // nothing listens there
                online.IsToggled = true;
                // Switching online with an unreachable port makes the app ask in a dialog, polled
                // for up to 10 s. Answering "No" keeps the app offline and turns the switch back
                // off.
                for (var i = 0; i < 100 && !(Rg.Plugins.Popup.Services.PopupNavigation.Instance.PopupStack.LastOrDefault() is DialogBasePopUpPage); i++)
                    await Task.Delay(100);
                ((DialogBasePopUpPage)Rg.Plugins.Popup.Services.PopupNavigation.Instance.PopupStack.Last()).NoCommand.Execute(null);
                await Task.Delay(300);
                Assert.False(SettingsService.Online);
                Assert.False(online.IsToggled);

                page.Port = port;
                // With the working port, switching on succeeds without any dialog.
                online.IsToggled = true;
                await Task.Delay(500);
                Assert.True(SettingsService.Online);
                Assert.Empty(Rg.Plugins.Popup.Services.PopupNavigation.Instance.PopupStack);
            }
            finally
            {
                page.Port = port;
                // Online is forced back to true even if an assertion above failed.
                SettingsService.Online = true;
                await Login(await Logout());
            }
        }

        [Fact]
        public async Task EmployeeBadgeIsLookedUpOnTheServer()
        {
            // the employee login that time recording asks for before its work: the badge is read on the login page
            var nav = app.Top.Navigation;
            // A validator for document type "T" is built over the current navigation.
            // RequestMitarbeiter opens MitarbeiterLoginPage and completes once an employee has
            // been identified.
            var validator = belnetor.Mde.Next.Validators.ValidationProcessor.BuildValidator(new belnetor.Mde.Next.Builders.MdeBelegBuilderBase(nav, new MdeBelegartenItem { Kennzeichen = "T" }), nav);
            var request = new belnetor.Mde.Next.Services.MitarbeiterService(nav).RequestMitarbeiter(validator, false);
            await app.WaitFor<MitarbeiterLoginPage>();
            Assert.True(HeadlessPlatform.NfcReader.PresentTag(new TagInfo("E0040150", "K-4711")));
            // WhenAny with a 10 s delay keeps the test from hanging. The assertion requires that
            // the request finished first.
            Assert.Same(request, await Task.WhenAny(request, Task.Delay(10000)));
            // The badge K-4711 resolves on the server to staff number 4711 with matchcode MUSTER.
            Assert.Equal(("4711", "MUSTER"), (request.Result.Nummer, request.Result.Matchcode));
            await app.WaitFor<BelegartPage>();
        }
    }
}
