/*
 * Runs inventory queries against /api/IVBelege for one count list (zaehllisteId) and one storage
 * place (platzId). Both IDs go in the route path, not the query. Failures show an error dialog and
 * produce a fallback value instead of an exception.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using belnetor.Mde.Next.Data;

namespace belnetor.Mde.Next.Services
{
    public class IVBelegeService : BaseDataProvider
    {
        public IVBelegeService(Xamarin.Forms.INavigation navigation) : base(navigation)
        {
        }
        public async Task<bool> LagerplatzDefined(int zaehllisteId, int platzId)
        {
            try
            {
                // The response is deserialized straight into a bool that says whether the place is
                // defined in the count list.
                string endPoint = $"{SettingsService.Host}/api/IVBelege/LagerplatzDefined/{SettingsService.SelectedConnection.Name}/{zaehllisteId}/{platzId}";
                return await HttpRequestProvider.GetAsync<bool>(endPoint, "");
            }
            catch (Exception ex)
            {
                await DialogService.ShowErrorAsync(ex.Message);
                // On failure the result is false, which the caller cannot tell apart from a server
                // answer of "not defined".
                return false;
            }
        }

        public async Task<IEnumerable<MdeBelegPosition>> GetLagerplatzPositionen(int zaehllisteId, int platzId)
        {
            try
            {
                // Loads the positions already recorded for this place in the count list.
                string endPoint = $"{SettingsService.Host}/api/IVBelege/PlatzPositionen/{SettingsService.SelectedConnection.Name}/{zaehllisteId}/{platzId}";
                return await HttpRequestProvider.GetAsync<IEnumerable<MdeBelegPosition>>(endPoint, "");
            }
            catch (Exception ex)
            {
                await DialogService.ShowErrorAsync(ex.Message);
                // Returns null on failure, so an empty collection still means the server answered
                // with no positions.
                return null;
            }
        }
    }
}
