/*
 * Wraps the server's /api/fabelege endpoints for the selected connection. Each method builds a URL
 * from SettingsService.Host, the connection name and an optional query, then calls
 * HttpRequestProvider. Most methods catch any exception, show its message in a dialog and return
 * null, so callers must check for null. RequestFaBelegZeit ties the others together: it fetches
 * the list, opens a list page, and on selection loads the single item, validates it, pops the page
 * and completes the view model's task, which the caller awaits.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Threading.Tasks;
using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.ViewModels;
using belnetor.Mde.Next.Views;
using belnetor.Mde.Next.Validators;

namespace belnetor.Mde.Next.Services
{
    public class FaBelegeService : BaseDataProvider
    {
        /// <summary>
        /// The navigation object goes to the base constructor; RequestFaBelegZeit later pushes and
        /// pops its list page through Navigation.
        /// </summary>
        public FaBelegeService(Xamarin.Forms.INavigation navigation) : base(navigation)
        {
        }

        public async Task<IEnumerable<FaBelegZeitItem>> GetFaBelegeZeits(string mitarbeiterNummer, string search = null)
        {
            try
            {
                // The employee number is URL-encoded, so spaces or ampersands in it cannot break
                // the query.
                string qry = $"?mitarbeiterNummer={WebUtility.UrlEncode(mitarbeiterNummer)}";
                // WebUtility.UrlEncode returns null for null input, so a null search still sends
                // "&search=" with an empty value instead of leaving the parameter out.
                qry += $"&search={WebUtility.UrlEncode(search)}";
                string endPoint = $"{SettingsService.Host}/api/fabelege/GetFaBelegeZeits/{SettingsService.SelectedConnection.Name}{qry}";
                return await HttpRequestProvider.GetAsync<IEnumerable<FaBelegZeitItem>>(endPoint, "");
            }
            catch (Exception ex)
            {
                // Failures show up as an info dialog, not an error dialog, and the null return
                // signals the failure to the caller.
                await DialogService.ShowInfoAsync(ex.Message);
                return null;
            }
        }

        public async Task<FaBelegItem> GetFaBeleg4Zeit(int faBelId, string mitarbeiterNummer)
        {
            try
            {
                // The numeric belId is placed in the query as is; only the employee number needs
                // encoding.
                string qry = $"?belId={faBelId}&mitarbeiterNummer={WebUtility.UrlEncode(mitarbeiterNummer)}";           
                string endPoint = $"{SettingsService.Host}/api/fabelege/GetFaBeleg4Zeit/{SettingsService.SelectedConnection.Name}{qry}";
                return await HttpRequestProvider.GetAsync<FaBelegItem>(endPoint, "");
            }
            catch (Exception ex)
            {
                await DialogService.ShowInfoAsync(ex.Message);
                return null;
            }
        }

        public async Task<Tuple<FaBelegItem, FaBelegPositionItem>> RequestFaBelegZeit(ValidationProcessor validator, string mitarbeiterNummer, string mdeBelegkennzeichen, ZeitRmMode mode)
        {
            // Passing null as the search loads the unfiltered list. If the load fails (null), no
            // page is opened and the caller gets null at once.
            var faBelege = await GetFaBelegeZeits(mitarbeiterNummer, null);
            if (faBelege == null)
                return null;

            var vm = new PpsZeiterfassungListViewModel()
            {
                FaBelege = faBelege.ToList(),
                MdeBelegkennzeichen = mdeBelegkennzeichen
            };

            // The select handler runs for each tap. If validation fails, it returns before
            // popping, so the page stays open and the user can choose another entry.
            vm.SelectCommand = new MvvmHelpers.Commands.AsyncCommand<FaBelegZeitItem>(async (item) =>
            {
                try
                {
                    var faBelegItem = await GetFaBeleg4Zeit(item.BelId, item.Mitarbeiternummer);
                    if (!await validator.Validate(faBelegItem))
                        return;

                    // The page is popped before the result is set, so it has left the stack when
                    // the awaiting caller resumes.
                    await Navigation.PopAsync();
                    vm._taskCompletionSource.SetResult(faBelegItem);
                }
                catch (Exception ex)
                {
                    await DialogService.ShowInfoAsync(ex.Message);
                }
            });

            // The mode is applied to the view model before the page is built, so the page sees it
            // from the start.
            vm.SetModeCommand.Execute(mode);

            var page = new FaBelegZeitListPage(vm);
            await Navigation.PushAsync(page);
            
            // The method suspends here until the view model's ClosedTask finishes, which happens
            // after a selection or whatever else closes the list.
            return (Tuple<FaBelegItem, FaBelegPositionItem>)await vm.ClosedTask;
        }


        public async Task<MdeRueckMeldungenItem> SaveMdeRueckmeldung(MdeRueckMeldungenItem rm)
        {
            try
            {
                string endPoint = $"{SettingsService.Host}/api/fabelege/mdeRueckmeldungen/{SettingsService.SelectedConnection.Name}";
                return await HttpRequestProvider.PostAsync<MdeRueckMeldungenItem>(endPoint, rm);
            }
            catch (Exception ex)
            {
                await DialogService.ShowInfoAsync(ex.Message);
                return null;
            }
        }

        /// <summary>
        /// Returns a Success message without contacting the server, whatever numbers are passed.
        /// </summary>
        public async Task<ValidationMessage> IsAgApActive(string agNummer, string apNummer)
        {
            return await Task.FromResult(new ValidationMessage { Type = ValidationMessageType.Success });
        }


        public async Task<IEnumerable<FaBelegItem>> GetFaBelege(int[] faBelIds)
        {
            try
            {
                // A null or empty ID array returns an empty list with no request, so this case
                // gives an empty list, not null.
                if (faBelIds == null || !faBelIds.Any())
                    return new List<FaBelegItem>();

                string endPoint = $"{SettingsService.Host}/api/fabelege/getfabelege/{SettingsService.SelectedConnection.Name}";
                // The IDs go in the POST body rather than the query, so the URL length does not
                // depend on the array size.
                return await HttpRequestProvider.PostAsync<IEnumerable<FaBelegItem>>(endPoint, faBelIds);
            }
            catch (Exception ex)
            {
                await DialogService.ShowInfoAsync(ex.Message);
                return null;
            }
        }

        public async Task<IEnumerable<FaBelegItem>> GetAll()
        {
            try
            {
                string endPoint = $"{SettingsService.Host}/api/fabelege/getall/{SettingsService.SelectedConnection.Name}";
                return await HttpRequestProvider.GetAsync<IEnumerable<FaBelegItem>>(endPoint, "");
            }
            catch (Exception ex)
            {
                // Unlike the methods above, GetAll and GetFaBeleg report failures with an error
                // dialog instead of an info dialog.
                await DialogService.ShowErrorAsync(ex.Message);
                return null;
            }
        }

        public async Task<FaBelegItem> GetFaBeleg(int belId)
        {
            try
            {
                string qry = $"?belId={belId}";
                // The single-item lookup uses the base route with no action segment; belId goes in
                // the query.
                string endPoint = $"{SettingsService.Host}/api/fabelege/{SettingsService.SelectedConnection.Name}{qry}";
                return await HttpRequestProvider.GetAsync<FaBelegItem>(endPoint, "");
            }
            catch (Exception ex)
            {
                await DialogService.ShowErrorAsync(ex.Message);
                return null;
            }
        }
    }
}
