/*
 * Fetches FaBelegItem records from the server by posting a SyncRequest to the mdeapp Get endpoint
 * of the selected connection. It holds the HTTP provider and settings given to the constructor.
 */
using System.Collections.Generic;
using System.Threading.Tasks;
using belnetor.Extensions.DataSync;
using belnetor.Extensions.Http;
using belnetor.Mde.Next.Data.Services;

namespace belnetor.Mde.Next.Data
{
    public class FaBelegProvider
    {
        private readonly IHttpRequestProvider _requestProvider;
        private readonly ISettingsService _settingsService;

        public FaBelegProvider(IHttpRequestProvider requestProvider, ISettingsService settingsService)
        {
            _requestProvider = requestProvider;
            _settingsService = settingsService;
        }

        /// <summary>
        /// Builds the same request as BaseData.Get, but with no online check, no clause and no
        /// silent flag. The client ManId is always added.
        /// </summary>
        public Task<IEnumerable<FaBelegItem>> GetFaBelege(System.Collections.Generic.Dictionary<string, object> prms)
        {
            var uri = $"{_settingsService.Host}/api/mdeapp/Get/{_settingsService.SelectedConnection.Name}";
            var syncRequest = new SyncRequest();

            syncRequest.AppName = _settingsService.AppName;
            syncRequest.AppVersion = _settingsService.AppVersion;
            syncRequest.RequestParameters = prms;
            syncRequest.TypeIdentifier = $"{typeof(FaBelegItem).Assembly.GetName().Name}, {typeof(FaBelegItem).FullName}";

            syncRequest.AddMandant(_settingsService.SelectedConnection.ManId);

            return _requestProvider.PostAsync<IEnumerable<FaBelegItem>>(uri, syncRequest);
        }
    }
}
