/*
 * Generic remote read. It builds a SyncRequest naming the result type and posts it to the server's
 * mdeapp Get endpoint for the selected connection. The response is deserialized as a sequence of
 * T.
 */
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using belnetor.Extensions.Data;
using belnetor.Extensions.DataSync;
using belnetor.Extensions.Http;
using belnetor.Mde.Next.Data.Services;
using Dapper;

namespace belnetor.Mde.Next.Data
{
	public static class BaseData
	{
		public static Task<IEnumerable<T>?> Get<T>(ISettingsService settingsService, IHttpRequestProvider requestProvider, Dictionary<string, object?> prms, bool silent, bool addMandant = true)
		{
            // Offline, this overload returns an empty sequence without any request. The clause
            // overload below does no such check.
            if (settingsService.Online == false)
				return Task.FromResult<IEnumerable<T>?>(Enumerable.Empty<T>());

			return Get<T>(settingsService, requestProvider, prms, null, silent, addMandant);
		}

		public static Task<IEnumerable<T>?> Get<T>(ISettingsService settingsService, IHttpRequestProvider requestProvider, Dictionary<string, object?> prms, string? clause, bool silent, bool addMandant = true)
		{
            var uri = $"{settingsService.Host}/api/mdeapp/Get/{settingsService.SelectedConnection.Name}";
			var syncRequest = new SyncRequest();
			syncRequest.AppName = settingsService.AppName;
			syncRequest.AppVersion = settingsService.AppVersion;
			syncRequest.RequestParameters = prms;
			// The server receives the assembly name followed by the full type name, separated by a
			// comma, to know which rows to return.
			syncRequest.TypeIdentifier = $"{typeof(T).Assembly.GetName().Name}, {typeof(T).FullName}";
			syncRequest.Clause = clause;

			// When addMandant is true the selected connection's ManId is added to the request.
			if (addMandant)
				syncRequest.AddMandant(settingsService.SelectedConnection.ManId);

			return requestProvider.PostAsync<IEnumerable<T>>(uri, syncRequest, silent: silent);
		}
	}
}
