/*
 * Saves and deletes user favourites on the server first, and then mirrors the change into the
 * local database. There is no online check here, so both operations always call the service.
 */
using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.Services;
using Xamarin.Forms;
using System;
using System.Threading.Tasks;

namespace belnetor.Mde.Next.DataProviders
{
    public class BelegartenUserFavoritenDataProvider : BaseDataProvider
    {
        private readonly BelegartenUserFavoritenService _service;
        public BelegartenUserFavoritenDataProvider(INavigation navigation)
        : base(navigation)
        {
            this._service = new BelegartenUserFavoritenService(navigation);
        }
        public async Task Save(BelegartenUserFavoritenItem item)
        {
            try
            {
                var id = await _service.PostAsync(item);
                // An id of 0 is taken as not saved, so nothing is written locally. Otherwise the
                // server id is set on the item first, so the local copy carries the same id.
                if (id != 0)
                {
                    item.ID = id;
                    BelegartenUserFavoritenData.Save(SettingsService.LocalConnection, null, item);
                }
            }
            catch (Exception ex)
            {
                await DialogService.ShowErrorAsync(ex.Message);
            }
        }
        public async Task Delete(BelegartenUserFavoritenItem item)
        {
            try
            {
               await _service.DeleteAsync(item);
                // The local row is removed only after the remote delete completes without an
                // exception. Errors are shown with ShowErrorAsync, not as info messages.
                BelegartenUserFavoritenData.Delete(SettingsService.LocalConnection, null, item);
            }
            catch (Exception ex)
            {
                await DialogService.ShowErrorAsync(ex.Message);
            }
        }
    }
}
