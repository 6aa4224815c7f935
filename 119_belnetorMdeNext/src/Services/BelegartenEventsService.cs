/*
 * Builds event requests from a document builder and an optional position, then sends them to the
 * server's belegartevents routes, one route per kind of event. Every sender starts from
 * GetRequest, sets EventName and Input, and posts to a URL made of SettingsService.Host, the route
 * and the selected connection's name. When SettingsService.Online is false nothing is sent: the
 * user-input and init-field calls yield null and the submit calls yield true. Failures are shown
 * through DialogService and turned into null or false instead of being thrown.
 */
using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.Builders;
using System;
using System.Linq;
using System.Threading.Tasks;

namespace belnetor.Mde.Next.Services
{
    public class BelegartenEventsService : BaseDataProvider
    {
        
        public BelegartenEventsService(Xamarin.Forms.INavigation navigation) : base(navigation)
        {

        }

        /// <summary>
        /// Copies header data from mdeBuilder.MdeBeleg, user data from SettingsService and, when
        /// given, position data and target-document (Soll) data into one request. Every position
        /// field is null when mdePos is null. Both Menge and IstMenge take mdePos.Menge, and a
        /// missing FaBelID becomes 0. UserDefinedFields is filled only when mdePos is a
        /// UserDefinedFieldEntityBase.
        /// </summary>
        public MdeBelegartenEventRequest GetRequest(MdeBelegBuilderBase mdeBuilder, MdeBelegPosition mdePos = null)
        {
            var request = new MdeBelegartenEventRequest()
            {
                Mandant = mdeBuilder.MdeBeleg.Mandant,
                MdeErfasser = this.SettingsService.MdeUser?.UserName,
                Sprache = this.SettingsService.MdeUser?.Sprache,
                Kennzeichen = mdeBuilder.MdeBelegart.Kennzeichen,
                SessionID = mdeBuilder.MdeBeleg.SessionID,
                MachineID = mdeBuilder.MdeBeleg.MachineID,
                MdeBelID = mdeBuilder.MdeBeleg.MdeBelID,
                Geschaeftsjahr = this.SettingsService.ManJahr,
                Standort = mdeBuilder.MdeBeleg.Standort,
                Arbeitsplatz = this.SettingsService.MdeUser?.Arbeitsplatz,
                FaBelID = mdeBuilder.MdeBeleg.FaBelID ?? 0,
                Empfaenger = mdeBuilder.MdeBeleg.Empfaenger,
                MdeBelPosID = mdePos?.MdeBelPosID,
                Artikelnummer = mdePos?.Artikelnummer,
                AuspraegungID = mdePos?.AuspraegungID,
                Versandeinheit = mdePos?.PaletteItem?.Versandeinheit,
                Belegjahr = mdePos?.PaletteItem?.Belegjahr,
                Menge = mdePos?.Menge,
                IstMenge = mdePos?.Menge,
                PosType = (short?)mdePos?.PosType,
                SollMachineID = mdeBuilder.SollBeleg?.MachineID,
                SollMdeBelID = mdeBuilder.SollBeleg?.MdeBelID,
                SollSessionID = mdeBuilder.SollBeleg?.SessionID,
                SollMdeBelPosID = mdePos?.SollBelegPosition?.MdeBelPosID,
                SollArtikelnummer = mdePos?.SollBelegPosition?.Artikelnummer,
                SollAuspraegungID = mdePos?.SollBelegPosition?.AuspraegungID,
                RestMenge = mdePos?.SollBelegPosition?.RestMenge,
                LagerPlatzID = mdePos?.LagerPlatzID,
                HerkunftsLPKennung = mdePos?.HerkunftsLPKennung,
                Vorgang = mdeBuilder.MdeBeleg.VorgangID,
                UserDefinedFields = (mdePos as belnetor.Extensions.Data.UserDefinedFieldEntityBase)?.UserDefinedFields.Clone()
            };

            // For document types with an online production mode, the head fields come from the
            // last BelAufN position. Example: positions [BelAufN A, other, BelAufN B] give B's
            // article number, variant and quantity. With no BelAufN position, the request is
            // returned without head fields.
            if (mdeBuilder.MdeBelegart.OnlineProduktionModus != OnlineProduktionModus.None)
            {
                var last = mdeBuilder.MdeBeleg.Positionen.LastOrDefault(a => a.PosType == MdePositionsType.BelAufN);
                if (last == null) return request;
                request.OnlineProduktionKopfArtikel = last.Artikelnummer;
                request.OnlineProduktionKopfAuspraegungId = last.AuspraegungID;
                request.OnlineProduktionKopfMenge = last.Menge;
            }

            return request;
        }

        /// <summary>
        /// Adds the submit event's enum name as EventName to the shared request; nothing is sent
        /// here.
        /// </summary>
        public MdeBelegartenEventRequest GetRequest(BelegartenSubmitEvents eventName, MdeBelegBuilderBase mdeBuilder, MdeBelegPosition mdePos = null)
        {
            var request = GetRequest(mdeBuilder, mdePos);
            request.EventName = eventName.ToString();
            return request;
        }

        /// <summary>
        /// Builds the request with the event name and the raw input, then hands it to
        /// ProcessUserInputEvent. The request the server returns is passed back, or null when
        /// offline or after an error.
        /// </summary>
        public async Task<MdeBelegartenEventRequest> ProcessUserInput(MdeBelegBuilderBase mdeBuilder, BelegartenUserInputEvents eventName, MdeBelegPosition mdePos, string input)
        {
            var request = GetRequest(mdeBuilder, mdePos);
            request.EventName = eventName.ToString();
            request.Input = input;
            return await ProcessUserInputEvent(request);
        }

        public async Task<MdeBelegartenEventRequest> ProcessUserInputEvent(MdeBelegartenEventRequest request)
        {
            try
            {
                // Offline yields null without contacting the server, the same result as the
                // failure path below.
                if (!this.SettingsService.Online) return await Task.FromResult(default(MdeBelegartenEventRequest));
                var endpoint = this.SettingsService.Host + "/api/belegartevents/processuserinput/" + this.SettingsService.SelectedConnection.Name;
                return await this.HttpRequestProvider.PostAsync<MdeBelegartenEventRequest>(endpoint, request);
            }
            catch (Exception exc)
            {
                // The exception message is shown as an error popup and awaited, so the method
                // returns only after the user dismisses it.
                await DialogService.ShowErrorAsync(exc.Message);
            }
            return null;
        }

        /// <summary>
        /// Works like ProcessUserInput but targets the init-field route through
        /// ProcessInitFieldEvent.
        /// </summary>
        public async Task<MdeBelegartenEventRequest> ProcessInitField(MdeBelegBuilderBase mdeBuilder, BelegartenInitFieldEvents eventName, MdeBelegPosition mdePos, string input)
        {
            var request = GetRequest(mdeBuilder, mdePos);
            request.EventName = eventName.ToString();
            request.Input = input;
            return await ProcessInitFieldEvent(request);
        }

        public async Task<MdeBelegartenEventRequest> ProcessInitFieldEvent(MdeBelegartenEventRequest request)
        {
            try
            {
                if (!this.SettingsService.Online) return await Task.FromResult(default(MdeBelegartenEventRequest));
                var endpoint = this.SettingsService.Host + "/api/belegartevents/processinitfield/" + this.SettingsService.SelectedConnection.Name;
                return await this.HttpRequestProvider.PostAsync<MdeBelegartenEventRequest>(endpoint, request);
            }
            catch (Exception exc)
            {
                await DialogService.ShowErrorAsync(exc.Message);
            }
            return null;
        }

        public async Task<bool> ProcessEvent(MdeBelegBuilderBase mdeBuilder, BelegartenSubmitEvents belegartenEvent, MdeBelegPosition mdePos, string input)
        {
            try
            {
                // Offline returns true before any request is built. Exceptions while building or
                // sending show an info popup and give false.
                if (!this.SettingsService.Online) return true;
                var request = GetRequest(mdeBuilder, mdePos);
                request.Input = input;
                request.EventName = belegartenEvent.ToString();
                return await ProcessEvent(request);
            }
            catch (Exception exc)
            {
                await DialogService.ShowInfoAsync(exc.Message);
            }
            return false;
        }

        /// <summary>
        /// Posts the request and walks the returned validation messages in order, stopping at the
        /// first one that makes ok false. Example: [Warning, Ask answered No, Error] shows the
        /// warning, asks, and returns false without showing the error; [Hint, Ask answered Yes]
        /// returns true.
        /// </summary>
        public async Task<bool> ProcessEvent(MdeBelegartenEventRequest request)
        {
            try
            {
                if (!this.SettingsService.Online) return true;
                var endpoint = this.SettingsService.Host + "/api/belegartevents/processevent/" + this.SettingsService.SelectedConnection.Name;
                var results = await this.HttpRequestProvider.PostAsync<System.Collections.Generic.IEnumerable<ValidationMessage>>(endpoint, request);

                bool ok = true;
                foreach (var item in results)
                {
                    // Null entries are skipped, and message types not listed in the switch leave
                    // ok unchanged.
                    if (item is null) continue;
                    switch (item.Type)
                    {
                        case ValidationMessageType.Ask:
                            ok = await DialogService.ShowConfirmationDialogAsync(item.Message);
                            break;
                        case ValidationMessageType.Hint:
                        case ValidationMessageType.Warning:
                            await DialogService.ShowInfoAsync(item.Message);
                            break;
                        case ValidationMessageType.Error:
                            await DialogService.ShowErrorAsync(item.Message);
                            ok = false;
                            break;
                    }
                    // An Ask answered No, or any Error, ends the walk at once, so a later Ask
                    // cannot turn the result back to true.
                    if (!ok) return false;
                }
                return ok;
            }
            catch (Exception exc)
            {
                // Any exception is shown as info, not as an error, and the event counts as
                // rejected.
                await DialogService.ShowInfoAsync(exc.Message);
            }
            return false;
        }
    }
}
