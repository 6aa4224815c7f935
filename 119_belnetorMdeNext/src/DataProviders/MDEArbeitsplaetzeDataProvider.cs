/*
 * Loads MdeArbeitsplatzItem records, either all of them or one by key, from the online service or
 * from MdeArbeitsplaetzeData for the current Mandant, according to SettingsService.Online. It also
 * lets the user pick one record from a list page. Load failures show an info dialog and return
 * null instead of throwing.
 */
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
    internal class MdeArbeitsplaetzeDataProvider : BaseDataProvider
    {
        private readonly MdeArbeitsplaetzeService _mdeArbeitsplaetzeService;

        #region CTOR

        public MdeArbeitsplaetzeDataProvider(INavigation navigation) : base(navigation)
        {
            _mdeArbeitsplaetzeService = new MdeArbeitsplaetzeService(Navigation);
        }

        #endregion

        /// <summary>
        /// Loads the full list, which SelectArbeitsplatz uses to fill its selection page.
        /// </summary>
        public async Task<IEnumerable<MdeArbeitsplatzItem>> Get()
        {
            try
            {
                if (SettingsService.Online) return await _mdeArbeitsplaetzeService.Get();

                return MdeArbeitsplaetzeData.Get(SettingsService.LocalConnection, null, SettingsService.Mandant);
            }
            catch (Exception ex)
            {
                await DialogService.ShowInfoAsync(ex.Message);
                return null;
            }
        }

        /// <summary>
        /// Returns null after a failure, so callers must check the item before using it.
        /// </summary>
        public async Task<MdeArbeitsplatzItem> Get(string arbeitsplatz)
        {
            try
            {
                if (SettingsService.Online) return await _mdeArbeitsplaetzeService.Get(arbeitsplatz);

                return MdeArbeitsplaetzeData.Get(SettingsService.LocalConnection, null, SettingsService.Mandant, arbeitsplatz);
            }
            catch (Exception ex)
            {
                await DialogService.ShowInfoAsync(ex.Message);
                return null;
            }
        }

        /// <summary>
        /// The list page relies on Get returning a list; if Get fails and returns null, no list
        /// is shown and null is returned.
        /// </summary>
        public async Task<MdeArbeitsplatzItem> SelectArbeitsplatz()
        {
            var items = await Get();
            if (items == null) return null;
            // The template is taken from the "Arbeitsplatz" resource, and the items are turned
            // into a List before they are handed to the list page.
            var dt = Application.Current.Resources["Arbeitsplatz"] as DataTemplate;

            return await Navigation.NavigateToList<MdeArbeitsplatzItem>(AppResources.CaptionSelectArbeitsplatz, dt, items.ToList());
        }
    }
}
