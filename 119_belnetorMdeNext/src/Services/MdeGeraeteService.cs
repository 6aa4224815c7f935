/*
 * Sends device records and usage updates to the server and reads the devices in use, each call
 * building its URL from the configured host, an api/mdegeraete route and the selected connection's
 * name. Save and RefreshUsageDetails post, show any exception in an info dialog and do not rethrow
 * it, so their callers always get a completed task. GetUsedMdeDevices has no catch and passes its
 * silent flag to the request provider.
 */
using belnetor.Mde.Next.Data;
using System;
using System.Collections.Generic;
using System.Net;
using System.Threading.Tasks;
using Xamarin.Forms;

namespace belnetor.Mde.Next.Services
{
    class MdeGeraeteService : BaseDataProvider
    {
        public MdeGeraeteService(INavigation navigation) : base(navigation) { }

        public async Task Save(MDEGeraeteItem item)
        {
            try
            {
                var endPoint = $"{SettingsService.Host}/api/mdegeraete/save/{SettingsService.SelectedConnection.Name}";

                await HttpRequestProvider.PostAsync(endPoint, item);
            }
            catch (Exception ex)
            {
                await DialogService.ShowInfoAsync(ex.Message);
            }
        }

        public async Task RefreshUsageDetails(string machineId, string appName, string mdeUser, string mdeBelegart)
        {
            try
            {
                // machineId and mdeUser are URL-encoded before being placed in the query string.
                var qry = $"?machineId={WebUtility.UrlEncode(machineId)}&appName={appName}&mdeUser={WebUtility.UrlEncode(mdeUser)}&mdeBelegart={mdeBelegart}";
                var endPoint = $"{SettingsService.Host}/api/mdegeraete/refreshusagedetails/{SettingsService.SelectedConnection.Name}{qry}";

                // All values travel in the query string, so the request body is null.
                await HttpRequestProvider.PostAsync(endPoint, null);
            }
            catch (Exception ex)
            {
                await DialogService.ShowInfoAsync(ex.Message);
            }
        }

        public Task<IEnumerable<MDEGeraeteItem>> GetUsedMdeDevices(string mdeUser, string mdeBelegart, bool silent = false)
        {
            var qry = $"?mdeUser={WebUtility.UrlEncode(mdeUser)}&mdeBelegart={mdeBelegart}";
            var endPoint = $"{SettingsService.Host}/api/mdegeraete/GetUsedMdeDevices/{SettingsService.SelectedConnection.Name}{qry}";
            // The provider's task is returned without being awaited or caught, so whatever it
            // throws reaches the caller.
            return HttpRequestProvider.GetAsync<IEnumerable<MDEGeraeteItem>>(endPoint, "", silent);
        }
    }
}
