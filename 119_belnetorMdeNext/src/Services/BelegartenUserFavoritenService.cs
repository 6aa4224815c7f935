/*
 * Sends a user's favourite document-type entry to the server to store it or remove it. Both calls
 * are POSTs to the belegartenUserFavoriten route under the selected connection. Errors are shown
 * as error popups instead of being thrown.
 */
using belnetor.Mde.Next.Data;
using System;
using System.Threading.Tasks;

namespace belnetor.Mde.Next.Services
{
    class BelegartenUserFavoritenService : BaseDataProvider
    {
        public BelegartenUserFavoritenService(Xamarin.Forms.INavigation navigation) : base(navigation)
        {

        }

        /// <summary>
        /// Returns the int the server sends back. After a failure the error popup is awaited and 0
        /// is returned, so a caller cannot tell a failure from a server reply of 0.
        /// </summary>
        public async Task<int> PostAsync(BelegartenUserFavoritenItem item)
        {
            try
            {
                var endpoint = this.SettingsService.Host + "/api/belegartenUserFavoriten/" + this.SettingsService.SelectedConnection.Name;
                return await this.HttpRequestProvider.PostAsync<int>(endpoint, item);
            }
            catch (Exception exc)
            {
                await this.DialogService.ShowErrorAsync(exc.Message);
            }
            return default(int);
        }

        /// <summary>
        /// Removal also uses POST, to the delete sub-route, and the item the server returns is
        /// discarded.
        /// </summary>
        public async Task DeleteAsync(BelegartenUserFavoritenItem item)
        {
            try
            {
                var endpoint = this.SettingsService.Host + "/api/belegartenUserFavoriten/delete/" + this.SettingsService.SelectedConnection.Name;
                await this.HttpRequestProvider.PostAsync<BelegartenUserFavoritenItem>(endpoint, item);
            }
            catch (Exception exc)
            {
                await this.DialogService.ShowErrorAsync(exc.Message);
            }
        }
    }
}
