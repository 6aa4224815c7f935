/*
 * Posts an updated user record to the api/mdeuser/update route of the selected connection; any
 * exception is shown in an info dialog and swallowed, so the returned task does not tell the
 * caller whether the update succeeded.
 */
using belnetor.Mde.Next.Data;
using System;
using System.Threading.Tasks;
using Xamarin.Forms;

namespace belnetor.Mde.Next.Services
{
    class MdeUserService : BaseDataProvider
    {
        public MdeUserService(INavigation navigation) : base(navigation) { }

        public async Task UpdateUser(MdeUserItem mdeUser)
        {
            try
            {
                var endPoint = $"{SettingsService.Host}/api/mdeuser/update/{SettingsService.SelectedConnection.Name}";

                await HttpRequestProvider.PostAsync(endPoint, mdeUser);
            }
            catch (Exception ex)
            {
                await DialogService.ShowInfoAsync(ex.Message);
            }
        }
    }
}
