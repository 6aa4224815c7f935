/*
 * Fetches every load carrier (Ladungstraeger) for the selected connection from
 * /api/ladungstraeger. A single GET is made. On any exception the message is shown as an info
 * dialog and null is returned.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using belnetor.Mde.Next.Data;

namespace belnetor.Mde.Next.Services
{
    public class LadungstraegerService : BaseDataProvider
    {
        public LadungstraegerService(Xamarin.Forms.INavigation navigation) : base(navigation)
        {
        }

        public async Task<IEnumerable<LadungstraegerItem>> Get()
        {
            try
            {
                string endPoint = $"{SettingsService.Host}/api/ladungstraeger/{SettingsService.SelectedConnection.Name}";
                return await HttpRequestProvider.GetAsync<IEnumerable<LadungstraegerItem>>(endPoint, "");
            }
            catch (Exception ex)
            {
                await DialogService.ShowInfoAsync(ex.Message);
                return null;
            }
        }
    }
}
