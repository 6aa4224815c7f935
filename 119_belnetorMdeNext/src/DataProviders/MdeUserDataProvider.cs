/*
 * Saves an MdeUserItem: online it is first sent to MdeUserService, and in both modes it is then
 * written to MdeUserData on the local connection; any exception ends in an error dialog instead of
 * propagating.
 */
using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.Services;
using System;
using System.Threading.Tasks;
using Xamarin.Forms;
namespace belnetor.Mde.Next.DataProviders
{
    public class MdeUserDataProvider : BaseDataProvider
    {
        private readonly MdeUserService _service;

        public MdeUserDataProvider(INavigation navigation) : base(navigation)
        {
            _service = new MdeUserService(navigation);
        }
        public async Task Save(MdeUserItem item)
        {
            try
            {
                if (SettingsService.Online)
                    await _service.UpdateUser(item);

                // Runs in both modes, keeping the local copy current; if the online update throws,
                // this local save is skipped.
                MdeUserData.Save(SettingsService.LocalConnection, null, item);
            }
            catch (Exception exc)
            {
                await DialogService.ShowErrorAsync(exc.Message);
            }
        }
    }
}
