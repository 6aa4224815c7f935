/*
 * Turns a tapped area name into a list of document types, shows them on a pushed selection page,
 * and acts on the user's choice once that page has appeared. Before anything starts, the client
 * version and any use of the chosen type on other devices are checked. Then a builder runs its
 * prepare, workflow and usage-refresh steps in that order. TappedGroup runs the same checks and
 * builder steps directly for one item after reloading it from the local store. Failures on either
 * path are shown as error messages rather than rethrown.
 */
using belnetor.Extensions.Http;

using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;

using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace belnetor.Mde.Next.Controls {

  [XamlCompilation(XamlCompilationOptions.Compile)]
  public partial class BelegArtenAnzeigeGruppeGrid : ContentView {

    public System.Windows.Input.ICommand ButtonTappedCommand { get; set; }
    /// <summary>
    /// Resolved from the service provider on first access and cached in _settingsService; a null
    /// result is not cached, so later accesses ask the provider again.
    /// </summary>
    public Data.Services.ISettingsService SettingsService {
      get {
        if (this._settingsService == null) { this._settingsService = Startup.ServiceProvider.GetService<Data.Services.ISettingsService>(); }
        return this._settingsService;
      }
    }

    private Data.Services.ISettingsService _settingsService;

    public BelegArtenAnzeigeGruppeGrid () {
      // The property raises no change notification, so it is assigned before InitializeComponent
      // so that bindings built there read the command rather than null.
      this.ButtonTappedCommand = new MvvmHelpers.Commands.AsyncCommand<string>(this.DoAsync);
      InitializeComponent();

    }

    private async Task DoAsync(string arg) {
      try {
        // arg must name a BelegBereich member; otherwise Enum.Parse throws, the outer catch shows
        // the message and no page is pushed.
        Data.BelegBereich result = (Data.BelegBereich)Enum.Parse(typeof(Data.BelegBereich), arg);


        // The raw arg string is the area filter, combined with the selected connection's ManId.
        var belegarten = Data.MdeBelegartenData.Get(SettingsService.LocalConnection, null, new Dictionary<string, object>() {
          { "Bereich", arg},
          { "Mandant", SettingsService.SelectedConnection.ManId}
        });

        var orderedBelegarten = belegarten.OrderBy(b => b.Anzeigeindex);
        Views.BelegartPage layout = new Views.BelegartPage(Navigation) { BelegartenItems = orderedBelegarten, BelegBereich = result };

        // Runs after the selection page's appearing transition ends and does nothing when no item
        // was selected. PopAsync removes the selection page before the builder starts, so the
        // workflow does not open on top of it.
        layout.AppearingTransactionEnded += async delegate {
          try {
            await ValidateSoftwareVersion();
            if (layout.SelectedBelegart == null) { return; }
            if (!await ValidateBelegartChoise(this.SettingsService, layout.SelectedBelegart)) { return; }
            await this.Navigation.PopAsync();

            var builder = Builders.MdeBuilderFactory.GetMdeBuilder(Navigation, layout.SelectedBelegart);
            await builder.Prepare();
            await builder.StartWorkflow();
            await builder.RefreshMdeGeraeteUsageDetails();
          } catch (NoConnectionException ex) {
            new belnetor.Mde.Next.ViewModels.MdeBaseViewModel(this.Navigation).ShowError(Resources.AppResources.ErrorNoConnection);
          } catch (NotImplementedException ex) {
            new belnetor.Mde.Next.ViewModels.MdeBaseViewModel(this.Navigation).ShowError(ex.Message);
          } catch (Exception ex) {
            new belnetor.Mde.Next.ViewModels.MdeBaseViewModel(this.Navigation).ShowError(ex.Message);
          }
        };

        await this.Navigation.PushAsync(layout);
      } catch (Exception ex) {
        new belnetor.Mde.Next.ViewModels.MdeBaseViewModel(this.Navigation).ShowError(ex.Message);
      }
    }

    /// <summary>
    /// Returns true unless the item is a target-document type with a nonzero lock mode and another
    /// device uses it. The current device is dropped by a case-insensitive machine ID match: for
    /// used devices "A" and "b" on device "B", devices becomes "A", a snackbar is shown and false
    /// is returned. A null device list allows the choice.
    /// </summary>
    private async Task<bool> ValidateBelegartChoise(Data.Services.ISettingsService settingsService, Data.MdeBelegartenItem mdeBelegart) {

      if (!mdeBelegart.IstSollBelegBool) { return true; }
      if (mdeBelegart.SollbelegSperrModus.GetValueOrDefault() == 0) { return true; }

      var mdeGeraeteDataProvider = new DataProviders.MdeGeraeteDataProvider(this.Navigation);
      var geraete = await mdeGeraeteDataProvider.GetUsedMdeDevices(settingsService.MdeUser.UserName, mdeBelegart.Kennzeichen);
      if (geraete == null) { return true; }
      string devices = string.Join(", ", geraete.Where(a => a.MachineID.ToLower() != settingsService.DeviceService.MachineId().ToLower()).Select(a => a.MachineID).ToArray());
      if (string.IsNullOrWhiteSpace(devices)) { return true; }
      await new Mde.Next.ViewModels.MdeBaseViewModel(this.Navigation).ShowErrorSnackbarAsync(Resources.AppResources.ErrorBelegartUsedOnOtherDevice, Resources.AppResources.Device+": "+devices);
      return false;
    }

    /// <summary>
    /// A version mismatch only shows an exclamation; callers go on regardless.
    /// </summary>
    private async Task ValidateSoftwareVersion() {
      var updateManager = new Tools.UpdateManager(Navigation);
      var err = await updateManager.ValidateClientVersionToServerVersion();
      if (err != null) {
        new belnetor.Mde.Next.ViewModels.MdeBaseViewModel(this.Navigation).ShowExclamation(err);
      }
    }



    #region layout

    /// <summary>
    /// This is async void, so nothing outside can await or catch its exceptions; the catch blocks
    /// here handle every failure.
    /// </summary>
    private async void TappedGroup (Data.MdeBelegartenItem belegart) {
      try {
        if (belegart == null) { return; }
        // Replaces the tapped instance with the stored row matching its Kennzeichen and the
        // current ManId; the result is null when no row matches.
        belegart = Data.MdeBelegartenData.Get(this.SettingsService.LocalConnection, null, new Dictionary<string, object>() {
          { "Kennzeichen", belegart.Kennzeichen },
          { "Mandant", this.SettingsService.SelectedConnection.ManId }
        }).FirstOrDefault();
        await ValidateSoftwareVersion();
        if (belegart == null) { return; }
        if (!await ValidateBelegartChoise(this.SettingsService, belegart)) { return; }

        // artikeln in belegart lesen und in artikeln schreiben
        if (belegart != null && (belegart.MengenVorschlagModus & 8) != 0) {
          belegart.Artikeln.Clear();
          belegart.Artikeln.AddRange(
            await new DataProviders.BelegartenArtikelDataProvider(this.Navigation).Get(belegart.Kennzeichen)
          );
        }

        // Same builder step order as in DoAsync.
        var builder = Builders.MdeBuilderFactory.GetMdeBuilder(Navigation, belegart);
        await builder.Prepare();
        await builder.StartWorkflow();
        await builder.RefreshMdeGeraeteUsageDetails();
      }
      catch (NoConnectionException ex) {
        new belnetor.Mde.Next.ViewModels.MdeBaseViewModel(this.Navigation).ShowError(Resources.AppResources.ErrorNoConnection);
      }
      catch (NotImplementedException ex) {
        new belnetor.Mde.Next.ViewModels.MdeBaseViewModel(this.Navigation).ShowError(ex.Message);
      }
      catch (Exception ex) {
        new belnetor.Mde.Next.ViewModels.MdeBaseViewModel(this.Navigation).ShowError(ex.Message);
      }
    }
    #endregion
  }
}
