/*
 * Loads production order documents (FaBelege) and their time data, from the service when online
 * and from the local database otherwise. It also saves time postings (Rückmeldungen) the same way.
 * RequestFaBelegZeit opens a list of time entries for an employee and resolves its task only when
 * the selected document passes the validator. Unlike the other providers, most methods here have
 * no try/catch, so exceptions reach the caller.
 */
using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.Services;
using belnetor.Mde.Next.Validators;
using belnetor.Mde.Next.ViewModels;
using belnetor.Mde.Next.Views;
using MvvmHelpers.Commands;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Xamarin.Forms;

namespace belnetor.Mde.Next.DataProviders
{
    public class FaBelegeDataProvider : BaseDataProvider
    {
        private readonly FaBelegeService _faBelegeService;
        public FaBelegeDataProvider(INavigation navigation)
        : base(navigation)
        {
            this._faBelegeService = new FaBelegeService(Navigation);
        }
        public async Task<IEnumerable<FaBelegZeitItem>> GetFaBelegeZeits(string mitarbeiterNummer, string search = null)
        {
            // Errors are not caught here; RequestFaBelegZeit relies on this call and gets an
            // exception, not null, if loading fails.
            if (SettingsService.Online) return await _faBelegeService.GetFaBelegeZeits(mitarbeiterNummer, search);
            return FaBelegData.GetFaBelegeZeits(SettingsService.LocalConnection, null, SettingsService.Mandant, mitarbeiterNummer, search);
        }

        public async Task<FaBelegItem> GetFaBeleg4Zeit(int faBelId, string mitarbeiterNummer)
        {
            if (SettingsService.Online) return await _faBelegeService.GetFaBeleg4Zeit(faBelId, mitarbeiterNummer);
            return FaBelegData.GetFaBeleg4Zeit(SettingsService.LocalConnection, null, SettingsService.Mandant, faBelId, mitarbeiterNummer);
        }

        /// <summary>
        /// Shows the employee's time entries, switches the list into the given mode, and waits
        /// until a valid document is chosen. The result's position is always null.
        /// </summary>
        public async Task<Tuple<FaBelegItem,FaBelegPositionItem>> RequestFaBelegZeit(ValidationProcessor validator,string mittarbeiterNummer,string mdeBelegkennzeichen,ZeitRmMode mode)
        {
            var belege = await GetFaBelegeZeits(mittarbeiterNummer, null);
            // A null list ends the request before any page is pushed.
            if (belege == null) return null;
            var vm = new PpsZeiterfassungListViewModel()
            {
                FaBelege = belege.ToList(),
                MdeBelegkennzeichen = mdeBelegkennzeichen
            };
            // A selection loads the full document for that entry and employee. If the validator
            // rejects it, the page stays open for another choice; errors show a dialog and also
            // keep the page open.
            vm.SelectCommand = new AsyncCommand<FaBelegZeitItem>(async (FaBelegZeitItem item) =>
            {
                try
                {
                    var faBelegItem = await GetFaBeleg4Zeit(item.BelId,item.Mitarbeiternummer);
                    if (!await validator.Validate(faBelegItem)) return;
                    await Navigation.PopAsync();
                    // The result is wrapped in a tuple, as the caller casts to a tuple; the awaited
                    // value must match that type.
                    vm._taskCompletionSource.SetResult(new Tuple<FaBelegItem, FaBelegPositionItem>(faBelegItem, null));
                }
                catch (Exception ex)
                {
                    await DialogService.ShowInfoAsync(ex.Message);
                }
            });

            // The mode is set before the page is pushed, so the list opens already in that mode.
            vm.SetModeCommand.Execute(mode);
            await Navigation.PushAsync(new FaBelegZeitListPage(vm));
            return (Tuple<FaBelegItem, FaBelegPositionItem>)await vm.ClosedTask;
        }
        /// <summary>
        /// Online, the server's returned record is passed back. Offline, the posting is inserted
        /// locally and the same object is returned unchanged.
        /// </summary>
        public async Task<MdeRueckMeldungenItem> SaveMdeRueckmeldung(MdeRueckMeldungenItem rm)
        {
            if (SettingsService.Online)
            {
                return await _faBelegeService.SaveMdeRueckmeldung(rm);
            }
            MdeRueckmeldungenData.InsertFaBelegeZeits(SettingsService.LocalConnection, null, SettingsService.Mandant, rm);
            return rm;
        }

        public async Task<ValidationMessage> IsAgApActive(string agNummer, string apNummer)
        {
            // Returns a Success message for any AG/AP number.
            return await Task.FromResult(new ValidationMessage()
            {
                Type = ValidationMessageType.Success
            });
        }
        public async Task<IEnumerable<FaBelegItem>> GetFaBelege(int[] faBelIds)
        {
            if (SettingsService.Online)
            {
                return await _faBelegeService.GetFaBelege(faBelIds);
            }
            // Offline, the requested ids are passed to the local query as one array.
            return FaBelegData.GetFaBelege(SettingsService.LocalConnection, null, SettingsService.Mandant, faBelIds);
        }
        public async Task<FaBelegItem> Get(int belId)
        {
            if (SettingsService.Online)
            {
                return await _faBelegeService.GetFaBeleg(belId);
            }
            // The offline query uses a parameter dictionary with BelId and Mandant; the first row
            // is returned, or null if none matches.
            var prms = new Dictionary<string, object>()
            {
                { "BelId", belId },
                { "Mandant", SettingsService.Mandant }
            };
            return FaBelegData.Get(SettingsService.LocalConnection, null, prms).FirstOrDefault();
        }
        public async Task<IEnumerable<FaBelegItem>> GetAll()
        {
            if (SettingsService.Online) { return await _faBelegeService.GetAll(); }
            // Offline, only documents with IstBeendet = 0 and IstEingelastet = -1 for the current
            // Mandant are returned.
            var prms = new Dictionary<string, object>()
            {
                { "IstBeendet", 0 },
                { "IstEingelastet", -1 },
                { "Mandant", SettingsService.Mandant }
            };
            return FaBelegData.Get(SettingsService.LocalConnection, null, prms);
        }
    }
}
