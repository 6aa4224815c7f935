/*
 * Loads MitarbeiterItem records online through MitarbeiterService or offline from MitarbeiterData
 * filtered by SettingsService.Mandant, and lets the user pick one from a list page. Both Get
 * overloads catch exceptions, show the message in an info dialog and return null.
 * SelectMitarbeiter treats that null as nothing selected and shows no list.
 */
using belnetor.Extensions.Data.FromSage;
using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.Resources;
using belnetor.Mde.Next.Services;
using belnetor.Mde.Next.Tools;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Xamarin.Forms;

namespace belnetor.Mde.Next.DataProviders
{
    class MitarbeiterDataProvider : BaseDataProvider
    {
        private readonly MitarbeiterService _mitarbeiterService;

        public MitarbeiterDataProvider(INavigation navigation) : base(navigation)
        {
            _mitarbeiterService = new MitarbeiterService(Navigation);
        }

        /// <summary>
        /// Returns a sequence of matching items; the user name is passed unchanged to either
        /// backend.
        /// </summary>
        public async Task<IEnumerable<MitarbeiterItem>> Get(string userName)
        {
            try
            {
                if (SettingsService.Online)
                    return await _mitarbeiterService.Get(userName);
                else
                    return MitarbeiterData.Get(SettingsService.LocalConnection, null, SettingsService.Mandant, userName);
            }
            catch(Exception exc)
            {
                await DialogService.ShowInfoAsync(exc.Message);
                return null;
            }
        }

        /// <summary>
        /// Returns a single item for an employee number and a list of card numbers, both passed
        /// unchanged to the service or the local data class.
        /// </summary>
        public async Task<MitarbeiterItem> Get(string nummer, List<string> kartennummern)
        {
            try
            {
                if (SettingsService.Online)
                    return await _mitarbeiterService.Get(nummer, kartennummern);
                else
                    return MitarbeiterData.Get(SettingsService.LocalConnection, null, SettingsService.Mandant, nummer, kartennummern);
            }
            catch (Exception exc)
            {
                await DialogService.ShowInfoAsync(exc.Message);
                return null;
            }
        }

        public async Task<MitarbeiterItem> SelectMitarbeiter()
        {
            // A null user name is passed to load all employees; if loading fails, items is null
            // and no employee is selected.
            var items = await Get(null);
            if (items == null)
                return null;
            // The template comes from the "Mitarbeiter" application resource; NavigateToList shows
            // the items under CaptionSelectMitarbeiter and returns the chosen item.
            DataTemplate dt = Application.Current.Resources["Mitarbeiter"] as DataTemplate;

            MitarbeiterItem item =
                await Navigation.NavigateToList<MitarbeiterItem>(AppResources.CaptionSelectMitarbeiter, dt, items.ToList());

            return item;
        }
    }
}
