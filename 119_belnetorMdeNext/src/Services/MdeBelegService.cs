/*
 * Talks to several server areas for MDE documents: scanned positions under
 * /api/gescanntepositionen, error clearing, and target documents (Sollbelege), saving and listing
 * under /api/MdeData and /api/mdesollbeleg. The methods differ in error handling. The insert, both
 * delete methods and ClearError catch exceptions and show an info dialog. The other methods,
 * including all non-async Task-returning ones, let exceptions reach the caller. The optional
 * silent flag is passed straight through to HttpRequestProvider.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Threading.Tasks;
using belnetor.Mde.Next.Data;
using System.Globalization;

namespace belnetor.Mde.Next.Services
{
    public class MdeBelegService : BaseDataProvider
    {
        public MdeBelegService(Xamarin.Forms.INavigation navigation) : base(navigation)
        {
        }

        /// <summary>
        /// The whole collection is posted in one request. Errors are shown but not rethrown, so the
        /// caller's await completes normally even when the insert failed.
        /// </summary>
        public async Task InsertGescanntePositionen(IEnumerable<GescanntePositionItem> positionen)
        {
            try
            {
                string endPoint = $"{SettingsService.Host}/api/gescanntepositionen/insert/{SettingsService.SelectedConnection.Name}";
                await HttpRequestProvider.PostAsync(endPoint, positionen);
            }
            catch (Exception ex)
            {
                await DialogService.ShowInfoAsync(ex.Message);
            }
        }

        /// <summary>
        /// Sends the collection to the deletePositionen route, with the same catch-and-show
        /// handling as the insert.
        /// </summary>
        public async Task DeleteGescanntePositionen(IEnumerable<GescanntePositionItem> positionen)
        {
            try
            {
                string endPoint = $"{SettingsService.Host}/api/gescanntepositionen/deletePositionen/{SettingsService.SelectedConnection.Name}";
                await HttpRequestProvider.PostAsync(endPoint, positionen);
            }
            catch (Exception ex)
            {
                await DialogService.ShowInfoAsync(ex.Message);
            }
        }

        /// <summary>
        /// Unlike the delete above, this posts a single item to the "deletebeleg" route.
        /// </summary>
        public async Task DeleteGescanntePositionen4Beleg(GescanntePositionItem positionen)
        {
            try
            {
                string endPoint = $"{SettingsService.Host}/api/gescanntepositionen/deletebeleg/{SettingsService.SelectedConnection.Name}";
                await HttpRequestProvider.PostAsync(endPoint, positionen);
            }
            catch (Exception ex)
            {
                await DialogService.ShowInfoAsync(ex.Message);
            }
        }

        /// <summary>
        /// There is no try/catch here, so a failed request throws into the caller.
        /// </summary>
        public async Task ClearUnusedGescanntePositionen(GescanntePositionItem positionen)
        {
            string endPoint = $"{SettingsService.Host}/api/gescanntepositionen/clear/{SettingsService.SelectedConnection.Name}";
            await HttpRequestProvider.PostAsync(endPoint, positionen);
        }

        public async Task<IEnumerable<GescanntePositionItem>> GetGescanntePositionen4Versandeinheit(long versandeinheit, short belegjahr)
        {
            // Both values are numeric and go into the query without encoding.
            string qry = $"?versandeinheit={versandeinheit}&belegjahr={belegjahr}";
            string endPoint = $"{SettingsService.Host}/api/gescanntepositionen/getForVersandeinheit/{SettingsService.SelectedConnection.Name}{qry}";
            // Like ClearUnusedGescanntePositionen, this has no try/catch, so exceptions propagate.
            return await HttpRequestProvider.GetAsync<IEnumerable<GescanntePositionItem>>(endPoint, "", false);
        }

        public async Task ClearError(int sessionId, string machineId, long mdeBelId)
        {
            try
            {
                // Only machineId is encoded here; the two IDs are numeric.
                string qry = $"?sessionId={sessionId}&machineId={WebUtility.UrlEncode(machineId)}&mdeBelId={mdeBelId}";
                string endPoint = $"{SettingsService.Host}/api/clearerror/{SettingsService.SelectedConnection.Name}{qry}";
                // All arguments travel in the query, so the POST body is null.
                await HttpRequestProvider.PostAsync(endPoint, null);
            }
            catch (Exception ex)
            {
                await DialogService.ShowInfoAsync(ex.Message);
            }
        }

        public Task SaveBeleg(MdeBeleg beleg, SollBelegUpdateMode mode, SollBelegSperrMode sperrMode)
        {
            // The enums are sent as their integer values, so the server must use the same
            // numbering as SollBelegUpdateMode and SollBelegSperrMode.
            string qry = $"?mode={(int)mode}&sperrMode={(int)sperrMode}";
            string endPoint = $"{SettingsService.Host}/api/MdeData/savebeleg/{SettingsService.SelectedConnection.Name}{qry}";
            // The task is returned without awaiting, so exceptions appear when the caller awaits
            // it.
            return HttpRequestProvider.PostAsync(endPoint, beleg);
        }

        public Task<IEnumerable<MdeBelegListItem>> GetSollbelege(MdeBelegartenItem mdeBelegart, string machineId, string standort, bool silent = false)
        {
            // machineId and the code are not URL-encoded here; the user name and standort are.
            var args = $"?machineId={machineId}&mdeBelegKennzeichen={mdeBelegart.Kennzeichen}&user={WebUtility.UrlEncode(SettingsService.MdeUser.UserName)}&standort={WebUtility.UrlEncode(standort)}";
            var endPoint = $"{SettingsService.Host}/api/MdeData/SollBelege/{SettingsService.SelectedConnection.Name}{args}";

            // The current user's name is read from SettingsService.MdeUser when the URL is built.
            return HttpRequestProvider.GetAsync<IEnumerable<MdeBelegListItem>>(endPoint, "", silent);
        }

        public Task<IEnumerable<SollBelegeCounter>> GetSollbelegeAnzahl(IEnumerable<MdeBelegartenItem> mdeBelegart, string machineId, string standort, bool silent = false)
        {
            // One "mdeBelegarten" parameter is repeated for each document type flagged
            // IstSollBelegBool, for example codes A and B give "mdeBelegarten=A&mdeBelegarten=B".
            // When none are flagged, bargs is empty and the query has nothing between the two
            // ampersands that surround it.
            var bargs = string.Join("&", mdeBelegart.Where(a => a.IstSollBelegBool).Select(a => $"mdeBelegarten={a.Kennzeichen}"));
            var args = $"?machineId={machineId}&{bargs}&user={WebUtility.UrlEncode(SettingsService.MdeUser.UserName)}&standort={WebUtility.UrlEncode(standort)}";
            var endPoint = $"{SettingsService.Host}/api/MdeData/SollBelegeAnzahl/{SettingsService.SelectedConnection.Name}{args}";

            // Returns one counter entry per item as the server reports it; this method does not
            // post-process the result.
            return HttpRequestProvider.GetAsync<IEnumerable<SollBelegeCounter>>(endPoint, "", silent);
        }

        public Task<MdeBeleg> GenerateStuecklistenSollBeleg(string artikelnummer, int auspraegungId, string belegkennzeichen, decimal menge, bool silent = false)
        {
            // InvariantCulture makes the decimal use a dot whatever the device culture is, for
            // example 2.5 gives "2.5" and never "2,5".
            string dmenge = menge.ToString(CultureInfo.InvariantCulture);
            string qry = $"?artikel={WebUtility.UrlEncode(artikelnummer)}&auspraegungId={auspraegungId}&belegkennzeichen={belegkennzeichen}&menge={dmenge}";
            string endPoint = $"{SettingsService.Host}/api/mdesollbeleg/GetStuecklistenSollBeleg/{SettingsService.SelectedConnection.Name}{qry}";
            return HttpRequestProvider.GetAsync<MdeBeleg>(endPoint, "", silent);
        }

        public Task<MdeBeleg> GenerateAbfSollBeleg(string abfBereich, string belegkennzeichen, string empfaenger, int vorgangId, int validDays, bool silent = false)
        {
            // All values are path segments and none is URL-encoded. A null empfaenger becomes an
            // empty segment, giving two consecutive slashes in the route.
            string endPoint = $"{SettingsService.Host}/api/mdesollbeleg/GetAbfVorgangSollBeleg/{SettingsService.SelectedConnection.Name}/{abfBereich}/{belegkennzeichen}/{empfaenger ?? ""}/{vorgangId}/{validDays}";
            return HttpRequestProvider.GetAsync<MdeBeleg>(endPoint, "", silent);
        }

        public Task<IEnumerable<MdeBelegListItem>> GetIVbelege(MdeBelegartenItem mdeBelegart, string standort, bool silent = false)
        {
            // Only the location (standort) is encoded; the document-type code is inserted as it
            // is.
            var args = $"?mdeBelegKennzeichen={mdeBelegart.Kennzeichen}&standort={WebUtility.UrlEncode(standort)}";
            var endPoint = $"{SettingsService.Host}/api/MdeData/GetIVBelege/{SettingsService.SelectedConnection.Name}{args}";

            return HttpRequestProvider.GetAsync<IEnumerable<MdeBelegListItem>>(endPoint, "", silent);
        }

        public async Task<MdeBeleg> GetSollBeleg(int sessionId, string machineId, long mdeBelId)
        {
            // None of the query values is encoded here, including machineId.
            string qry = $"?sessionId={sessionId}&machineId={machineId}&mdeBelId={mdeBelId}";
            string endPoint = $"{SettingsService.Host}/api/MdeData/GetSollBeleg/{SettingsService.SelectedConnection.Name}{qry}";

            MdeBeleg beleg = await HttpRequestProvider.GetAsync<MdeBeleg>(endPoint, "", false);
            if (beleg != null)
            {
                // Each position gets a back-reference to its parent document after
                // deserialization, so positions can reach their document.
                foreach (var pos in beleg.Positionen)
                    pos.Parent = beleg;
            }

            return beleg;
        }

        public Task<IEnumerable<MdeBelegListItem>> GetErfassteBelege(string userName, bool silent = false)
        {
            // Lists the documents already captured by the given user, with the user name
            // URL-encoded.
            var qry = $"?user={WebUtility.UrlEncode(userName)}";
            var endPoint = $"{SettingsService.Host}/api/MdeData/erfasstebelege/{SettingsService.SelectedConnection.Name}{qry}";

            return HttpRequestProvider.GetAsync<IEnumerable<MdeBelegListItem>>(endPoint, "", silent);
        }
    }
}
