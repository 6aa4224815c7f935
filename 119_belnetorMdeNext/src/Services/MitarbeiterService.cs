/*
 * Loads employees from the server and runs an interactive employee login that waits until an
 * employee matching a typed number or a scanned card passes validation. The two Get overloads
 * query by user name or by number plus card numbers, and both show errors and return null.
 * RequestMitarbeiter wires three commands onto a new login view model, turns on NFC so a scanned
 * tag fills the card list and starts the lookup, pushes the login page and awaits its ClosedTask.
 * SwitchNFC adds or removes the handler on the main thread, on Android only.
 */
using belnetor.Mde.Next.Data;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Threading.Tasks;
using Xamarin.Forms;
using belnetor.Mde.Next.ViewModels;
using MvvmHelpers.Commands;
using belnetor.Mde.Next.Validators;
using belnetor.Mde.Next.DataProviders;
using belnetor.Mde.Next.Views;
using Plugin.NFC;

namespace belnetor.Mde.Next.Services
{
    public class MitarbeiterService : BaseDataProvider
    {
        public MitarbeiterService(INavigation navigation) : base(navigation) { }

        public async Task<IEnumerable<MitarbeiterItem>> Get(string userName)
        {
            try
            {
                // A blank user name yields a null query, which interpolates as nothing, so the URL
                // then carries no username parameter.
                var qry = !string.IsNullOrWhiteSpace(userName) ? $"?username={WebUtility.UrlEncode(userName)}" : null;
                var endPoint = $"{SettingsService.Host}/api/mitarbeiter/{SettingsService.SelectedConnection.Name}{qry}";

                return await HttpRequestProvider.GetAsync<IEnumerable<MitarbeiterItem>>(endPoint);
            }
            catch (Exception ex)
            {
                await DialogService.ShowInfoAsync(ex.Message);
                // Returning null rather than throwing means callers must check for null after an
                // error.
                return null;
            }
        }

        public async Task<MitarbeiterItem> Get(string nummer, List<string> kartennummern)
        {
            try
            {
                var qry = $"?nummer={WebUtility.UrlEncode(nummer)}";
                var endPoint = $"{SettingsService.Host}/api/mitarbeiter/getmitarbeiter/{SettingsService.SelectedConnection.Name}{qry}";

                return await HttpRequestProvider.PostAsync<MitarbeiterItem>(endPoint, kartennummern);
            }
            catch (Exception ex)
            {
                await DialogService.ShowInfoAsync(ex.Message);
                return null;
            }
        }

        async public Task<MitarbeiterItem> RequestMitarbeiter(ValidationProcessor validator, bool lookUpFromUser)
        {
            // This method awaits the view model's ClosedTask, which completes when the login
            // command sets the result on the view model's completion source.
            MitarbeiterLoginViewModel vm = new MitarbeiterLoginViewModel();

            // With lookUpFromUser, the employee linked to the current settings user name is
            // preselected; FirstOrDefault leaves it null when the lookup returns an empty list.
            if (lookUpFromUser)
            {
                var items = await new MitarbeiterDataProvider(Navigation).Get(SettingsService.MdeUser.UserName);
                vm.Mitarbeiter = items.FirstOrDefault();
            }

            vm.SelectMitarbeiterCommand = new AsyncCommand(async () =>
            {
                try
                {
                    vm.Mitarbeiter = await new MitarbeiterDataProvider(Navigation).SelectMitarbeiter();
                }
                catch (Exception ex)
                {
                    await DialogService.ShowInfoAsync(ex.Message);
                }
            });

            var loggedIn = false;
            vm.LoginMitarbeiterCommand = new AsyncCommand(async () =>
            {
                try
                {
                    if (vm.Mitarbeiter != null && !string.IsNullOrWhiteSpace(vm.Mitarbeiter.Nummer))
                    {
                        // When no card was scanned, the typed number, lower-cased, becomes the
                        // only card number, so typed input can also match the employee's card
                        // number.
                        if (!vm.Kartennummern.Any() && !string.IsNullOrWhiteSpace(vm.Nummer))
                            vm.Kartennummern.Add(vm.Nummer.ToLower());

                        // Matching ignores case through ToLower: a typed "a12" matches number
                        // "A12", and a card list holding "0ab" matches Kartennummer "0AB".
                        if (vm.Mitarbeiter.Nummer.ToLower() == vm.Nummer.ToLower() || vm.Kartennummern.Contains(vm.Mitarbeiter.Kartennummer.ToLower()))
                        {
                            // Only a validated employee closes the page; a failed match or failed
                            // validation leaves the page open for another attempt.
                            var isValid = await validator.Validate(vm.Mitarbeiter);

                            if (isValid)
                            {
                                // The page is popped before the result is set, so the awaiting
                                // caller resumes after navigation is back; a second login while
                                // the page is popping is ignored.
                                if (loggedIn) return;
                                loggedIn = true;
                                await Navigation.PopAsync();
                                vm._taskCompletionSource.SetResult(vm.Mitarbeiter);
                            }
                        }
                    }
                }
                catch (Exception ex)
                {
                    await DialogService.ShowErrorAsync(ex.Message);
                }
            });

            vm.InputMitarbeiterCommand = new AsyncCommand(async () =>
            {
                try
                {
                    if (!vm.Kartennummern.Any() && !string.IsNullOrWhiteSpace(vm.Nummer))
                        vm.Kartennummern.Add(vm.Nummer.ToLower());

                    // The lookup replaces any previously selected employee, and sets it to null
                    // when nothing is found.
                    vm.Mitarbeiter = await new MitarbeiterDataProvider(Navigation).Get(vm.Nummer, vm.Kartennummern);
                    // An employee whose Aktiv is 0 is loaded but is not logged in automatically.
                    if (vm.Mitarbeiter != null && vm.Mitarbeiter.Aktiv != 0)
                        vm.LoginMitarbeiterCommand.Execute(null);
                }
                catch (Exception ex)
                {
                    await DialogService.ShowInfoAsync(ex.Message);
                }
            });

            NdefMessageReceivedEventHandler onTagReceived = (tagInfo) =>
            {
                if (tagInfo == null)
                    return;

                // The non-blank record messages, lower-cased and de-duplicated, plus the tag's
                // serial number form the card list; records "AB1" and "ab1" with serial "X9" give
                // ["ab1", "x9"].
                var list = tagInfo.Records != null ? tagInfo.Records.Where(a => !string.IsNullOrWhiteSpace(a.Message)).Select(a => a.Message.ToLower()).Distinct().ToList() : new List<string>();
                list.Add(tagInfo.SerialNumber.ToLower());

                if (!list.Any())
                    return;

                // The card list is replaced before the input command runs, so the scanned values
                // drive the lookup.
                vm.Kartennummern = list;
                vm.InputMitarbeiterCommand?.Execute(null);
            };

            SwitchNFC(true, onTagReceived);

            await Navigation.PushAsync(new MitarbeiterLoginPage(vm));
            var res = (MitarbeiterItem)await vm.ClosedTask;
            // NFC stays on while the page is shown and is turned off with the same handler
            // instance that was added.
            SwitchNFC(false, onTagReceived);

            return res;
        }

        public static void SwitchNFC(bool on, Plugin.NFC.NdefMessageReceivedEventHandler callback)
        {
            if (Device.RuntimePlatform != "Android") return;

            CrossNFC.Legacy = false;
            if (!CrossNFC.IsSupported) return;

            // Changing the subscription and starting or stopping listening is queued on the main
            // thread, so it may run after this method has returned.
            Device.BeginInvokeOnMainThread(() =>
            {
                if (on)
                {
                    CrossNFC.Current.OnMessageReceived += callback;
                    CrossNFC.Current.StartListening();
                }
                else
                {
                    CrossNFC.Current.OnMessageReceived -= callback;
                    CrossNFC.Current.StopListening();
                }
            });
        }
    }
}
