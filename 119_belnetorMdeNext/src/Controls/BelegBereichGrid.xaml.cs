/*
 * A view whose buttons pass an area name through ButtonTappedCommand to DoAsync, which loads the
 * matching Belegarten from the local connection, sorted by Anzeigeindex. If several match, a
 * selection page is pushed and awaited; otherwise the single match, or null, goes straight to
 * StartBelegart. StartBelegart reloads the entry for the selected Mandant, checks the client
 * version and use on other devices, optionally refreshes its article list, then hands it to a
 * builder that runs the workflow. Failures end up as on-screen messages rather than propagating.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Input;
using Xamarin.CommunityToolkit.UI.Views;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.Resources;
using belnetor.Mde.Next.Views;
using belnetor.Mde.Next.Data.Services;
using belnetor.Extensions.Http;
using belnetor.Extensions.Data;
using belnetor.Extensions.DataSync;
using belnetor.Mde.Next.Tools;
using MvvmHelpers.Commands;
using belnetor.Mde.Next.DataProviders;
using belnetor.Mde.Next.Builders;
using Plugin.Connectivity;
using belnetor.Mde.Next.ViewModels;

namespace belnetor.Mde.Next.Controls
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class BelegBereichGrid : ContentView
    {
        /// <summary>
        /// Resolved from the service provider on first access and cached in the backing field
        /// afterwards.
        /// </summary>
        public ISettingsService SettingsService => _settingsService ?? (_settingsService = Startup.ServiceProvider.GetService<ISettingsService>());
        private ISettingsService _settingsService;

        public ICommand ButtonTappedCommand { get; set; }

        public BelegBereichGrid()
        {
            // Assigned before InitializeComponent because the property raises no change
            // notification, so bindings created while the XAML loads see the command.
            ButtonTappedCommand = new AsyncCommand<string>(DoAsync);
            InitializeComponent();
        }

        private async Task DoAsync(string arg)
        {
            BelegBereich bereich = BelegBereich.EK;
            switch (arg)
            {
                case "EK":
                    bereich = BelegBereich.EK;
                    break;
                case "VK":
                    bereich = BelegBereich.VK;
                    break;
                case "Lager":
                    bereich = BelegBereich.Lager;
                    break;
                case "Produktion":
                    bereich = BelegBereich.Produktion;
                    break;
                case "Etikettierung":
                    bereich = BelegBereich.Etikettierung;
                    break;
                case "Sonderbelege":
                    bereich = BelegBereich.Sonderbelege;
                    break;
                case "QS":
                    bereich = BelegBereich.QS;
                    break;
                case "BDE":
                    bereich = BelegBereich.BDE;
                    break;
            }

            // The query filters on the raw argument string, not on the enum value chosen above.
            var belegarten = MdeBelegartenData.Get(SettingsService.LocalConnection, null, new Dictionary<string, object> { { "Bereich", arg } }).OrderBy(b=>b.Anzeigeindex);

            // With zero matches FirstOrDefault yields null, and StartBelegart then returns without
            // doing anything.
            if (belegarten.Count() > 1)
            {
                var page = new BelegartPage(belegarten.ToList());
                await Navigation.PushAsync(page);
                // Completes when the selection page closes; a null result means nothing was
                // picked, so nothing starts.
                var belegartResult = await page.ListClosedTask;
                if (belegartResult != null)
                    StartBelegart(belegartResult);
                return;
            }
            else StartBelegart(belegarten.FirstOrDefault());
        }

        /// <summary>
        /// Returns true to allow the start. It blocks only when the entry is a target document, its
        /// lock mode is nonzero and other devices report using it. A null device list also allows
        /// it.
        /// </summary>
        private async Task<bool> ValidateBelegartChoise(ISettingsService settingsService, MdeBelegartenItem mdeBelegart)
        {
            if(!mdeBelegart.IstSollBelegBool) return true;
            if (mdeBelegart.SollbelegSperrModus.GetValueOrDefault() == 0) return true;
            var geraete = await new MdeGeraeteDataProvider(Navigation).GetUsedMdeDevices(settingsService.MdeUser.UserName, mdeBelegart.Kennzeichen);
            if (geraete == null) return true;
            // Machine IDs are compared case-insensitively via ToLower, and the current device is
            // excluded. An empty joined string means no other device is using the entry.
            var devices = String.Join(", ", geraete.Where(a=>a.MachineID.ToLower() != settingsService.DeviceService.MachineId().ToLower()).Select(a => a.MachineID).ToArray());
            if (string.IsNullOrWhiteSpace(devices)) return true;
            await new MdeBaseViewModel(Navigation).ShowErrorSnackbarAsync(AppResources.ErrorBelegartUsedOnOtherDevice, $"{AppResources.Device}: {devices}");
            return false;
        }

        private async Task ValidateSoftwareVersion()
        {
            // A version mismatch only shows a notice; the caller continues with the start
            // regardless.
            var err = await new UpdateManager(Navigation).ValidateClientVersionToServerVersion();
            if (err != null) new MdeBaseViewModel(Navigation).ShowExclamation(err);
        }

        /// <summary>
        /// Declared async void, so no caller can observe its exceptions; everything is caught and
        /// shown here instead.
        /// </summary>
        private async void StartBelegart(MdeBelegartenItem belegart)
        {
            try
            {
                if (belegart == null) return;
                // Reloaded by Kennzeichen and the current Mandant, so an entry not defined for the
                // selected client yields null and stops.
                belegart = MdeBelegartenData.Get(SettingsService.LocalConnection, null, new Dictionary<string, object>
                {
                    { "Kennzeichen", belegart.Kennzeichen },
                    { "Mandant", SettingsService.SelectedConnection.ManId }
                }).FirstOrDefault();
                if (belegart == null) return;

                await ValidateSoftwareVersion();
                if (!await ValidateBelegartChoise(SettingsService, belegart)) return;

                // When the bit with value 8 is set in MengenVorschlagModus, the stored article
                // list is replaced with one fetched by Kennzeichen.
                if (belegart != null && (belegart.MengenVorschlagModus & 8) != 0)
                {
                    belegart.Artikeln.Clear();
                    belegart.Artikeln.AddRange(await new BelegartenArtikelDataProvider(Navigation).Get(belegart.Kennzeichen));
                }

                // The builder steps must run in this order: prepare, start the workflow, then
                // refresh device usage details.
                MdeBelegBuilderBase builder = MdeBuilderFactory.GetMdeBuilder(Navigation, belegart);
                await builder.Prepare();
                await builder.StartWorkflow();
                await builder.RefreshMdeGeraeteUsageDetails(null);
            }
            catch (NoConnectionException)
            {
                // The connection case gets a fixed localized message. The catches below both show
                // the exception's own message.
                new MdeBaseViewModel(Navigation).ShowError(AppResources.ErrorNoConnection);
            }
            catch (NotImplementedException ex)
            {
                new MdeBaseViewModel(Navigation).ShowError(ex.Message);
            }
            catch (Exception ex)
            {
                new MdeBaseViewModel(Navigation).ShowError(ex.Message);
            }
        }
    }
}
