/*
 * Runs a time-recording workflow: it gets an employee, lets them pick a production order (FaBeleg)
 * and an optional position from a list page, then opens either a start page or a pause/end page
 * for the order's time feedback record. StartWorkflow calls ProcessWorkflow repeatedly; each round
 * pushes pages and awaits their ClosedTask, and the ValidationMessage it returns decides the loop.
 * A Success message starts another round, and any other message ends it. Page commands write the
 * shared FaBeleg, FaBelPos, Mitarbeiter and MdeRueckMeldung state before completing the page's
 * task source. Scanned text such as "order" or "order/position" is parsed by HangleScannerInput
 * and must pass the validators and the belegart event service before it is accepted.
 */
using belnetor.Extensions.Data.FromSage;
using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.DataProviders;
using belnetor.Mde.Next.Resources;
using belnetor.Mde.Next.Services;
using belnetor.Mde.Next.Tools;
using belnetor.Mde.Next.Validators;
using belnetor.Mde.Next.ViewModels;
using belnetor.Mde.Next.Views;
using MvvmHelpers.Commands;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Input;
using Xamarin.Forms;

namespace belnetor.Mde.Next.Builders
{
    /// <summary>
    /// One instance serves every round of the loop, so state left by one round, notably
    /// Mitarbeiter, carries into the next unless Restart clears it.
    /// </summary>
    public class MdeBuilderPpsZeit : MdeBelegBuilderBase
    {
        /// <summary>
        /// Written into Typ on every feedback record created by CreateNewRueckmeldung.
        /// </summary>
        private const short RueckmeldungsTypArbeitsplatz = 1;

        internal readonly MitarbeiterService _mitarbeiterService;
        /// <summary>
        /// Loads orders for the list, single orders for time recording, and saves feedback records;
        /// SaveMdeRueckmeldung's return value replaces MdeRueckMeldung.
        /// </summary>
        internal readonly FaBelegeDataProvider _faBelegService;
        public MitarbeiterItem Mitarbeiter { get; set; }

        public FaBelegPositionItem FaBelPos { get; set; }
        /// <summary>
        /// Set in ProcessWorkflow to the order's running record or a new one, then replaced by
        /// whatever each save returns.
        /// </summary>
        public MdeRueckMeldungenItem MdeRueckMeldung { get; private set; }

        /// <summary>
        /// Decides which page ProcessWorkflow opens: Start opens the start page, and every other
        /// value opens the pause/end page with that mode.
        /// </summary>
        public ZeitRmMode ZeitRmMode { get; set; }


        public MdeBuilderPpsZeit(INavigation navigation, MdeBelegartenItem belegart) : base(navigation, belegart)
        {
            _mitarbeiterService = new MitarbeiterService(navigation);
            _faBelegService = new FaBelegeDataProvider(navigation);
        }

        /// <summary>
        /// The combined validator checks the employee lookup, order and position choices and every
        /// feedback record before it is saved in this class.
        /// </summary>
        protected override void InitValidators()
        {
            base.InitValidators();
            Validator.AddValidator(new MitarbeiterValidator());
            Validator.AddValidator(new FaBelegNotBeendetEingelastetValidator());
            Validator.AddValidator(new FaBelegPositionArbeitsgangArbeitsplatzValidator());
            Validator.AddValidator(new MdeRueckmeldungMengeNotNullValidator());
            Validator.AddValidator(new MdeRueckmeldungMengeNotBiggerFaMengeValidator());
            Validator.AddValidator(new MdeRueckmeldungEndDateValidator());
            Validator.AddValidator(new MdeRueckmeldungFaNotNullValidator());
            Validator.AddValidator(new MdeRueckmeldungZeitMengeValidator());
        }

        /// <summary>
        /// Requires FaBeleg and Mitarbeiter to be set, which ProcessWorkflow ensures first.
        /// IstRuesten is -1 when ZeiterfassungModus is negative and 0 otherwise; for example, a
        /// mode of -2 gives -1 and a mode of 3 gives 0.
        /// </summary>
        MdeRueckMeldungenItem CreateNewRueckmeldung()
        {
            var rm = new MdeRueckMeldungenItem
            {
                New = true,
                MachineID = _settingsService.DeviceService.MachineId(),
                ReferenzBelID = FaBeleg.BelId,
                Mandant = FaBeleg.Mandant,
                MdeErfasserStart = _settingsService.MdeUser.UserName,
                Typ = RueckmeldungsTypArbeitsplatz,
                Mitarbeiternummer = Mitarbeiter.Nummer,
                MdeBelegkennzeichen = MdeBelegart.Kennzeichen,
                IstRuesten = (short)(MdeBelegart.ZeiterfassungModus < 0 ? -1 : 0),
                DatumZeitStart = DateTime.Now.StripMilliseconds(),
            };
            // FaBelPos may be null here when the list returned an order without a position.
            rm.SetFaBelegPosition(FaBelPos);
            return rm;
        }

        protected override void InitBeleg()
        {
            base.InitBeleg();

            // A MengeArt of -1 switches quantity handling to the order quantity.
            if (MdeBelegart.MengeArt == -1)
                Mengenart = ArtikelMengenart.Auftrag;
        }

        public override async Task StartWorkflow()
        {
            ValidationMessage msg = null;
            try
            {
                // Each pass is one complete round; a Success message from the previous round is
                // passed in so it can be shown before the next list opens.
                do
                {
                    msg = await ProcessWorkflow(msg);
                }
                while (msg != null && msg.Type == ValidationMessageType.Success);
            }
            catch (Exception ex)
            {
                // An exception from any round ends the whole loop after showing its message.
                new MdeBaseViewModel(_navigation).ShowError(ex.Message);
            }
        }

        /// <summary>
        /// Returns a None message to stop the loop, or the page's Success message to run another
        /// round.
        /// </summary>
        async Task<ValidationMessage> ProcessWorkflow(ValidationMessage msg)
        {
            // Shown here rather than on the page because the page has already been popped when its
            // result arrives.
            if (msg != null)
                new MdeBaseViewModel().ShowSuccess(msg.Message);

            if (Mitarbeiter == null)
            {
                // A property value of -1 asks the employee service to let the user choose, instead
                // of resolving the employee another way.
                var lookupFromUser = MdeBelegart.GetProperty<short>(MdeBelegartenItem.Properties.ShowMitarbeiterWorkflow) == (short)-1;
                Mitarbeiter = await _mitarbeiterService.RequestMitarbeiter(Validator, lookupFromUser);

                // Cancelling the employee choice ends the loop.
                if (Mitarbeiter == null)
                    return new ValidationMessage(ValidationMessageType.None);
            }

            // Check values 1 or 3 open the list in Start mode and all others in Admin mode;
            // RequestFaBelegZeit may still switch a non-Admin list to PauseOrEnd.
            ZeitRmMode listMode = (MdeBelegart.ZeiterfassungModusCheckValue == 1) || (MdeBelegart.ZeiterfassungModusCheckValue == 3) ? ZeitRmMode.Start : ZeitRmMode.Admin;
            var result = await RequestFaBelegZeit(Mitarbeiter.Nummer, listMode);

            // Null means the list was left without a selection, failed with an error, or closed
            // with a result that is not an order tuple.
            if (result == null)
                return new ValidationMessage(ValidationMessageType.None);

            FaBeleg = result.Item1;
            FaBelPos = result.Item2;

            MdeRueckMeldung = FaBeleg.GetRunningZeitRueckmeldung();

            // Check values 2 or 4 keep Admin; otherwise a running record leads to PauseOrEnd. For
            // example, check value 1 with no running record becomes Start below, and with a
            // running record it stays PauseOrEnd.
            ZeitRmMode = (MdeBelegart.ZeiterfassungModusCheckValue == 2) || (MdeBelegart.ZeiterfassungModusCheckValue == 4) ? ZeitRmMode.Admin : ZeitRmMode.PauseOrEnd;

            if (MdeRueckMeldung == null)
            {
                // In Admin mode a fresh record still goes to the pause/end page instead of the
                // start page.
                if (ZeitRmMode != ZeitRmMode.Admin)
                    ZeitRmMode = ZeitRmMode.Start;
                MdeRueckMeldung = CreateNewRueckmeldung();
            }

            var vm = CreateZeitErfassungViewModel();
            ValidationMessage lastOperMsg;
            if (ZeitRmMode == ZeitRmMode.Start)
            {
                lastOperMsg = await ProcessRmStart(vm);
            }
            else
            {
                // For a record that references a position, the page shows the record's own
                // position rather than the one picked in the list: first by operation-position id,
                // then by position id. If neither matches, FaBelPos stays null.
                if (MdeRueckMeldung.ReferenzBelPosID != 0)
                {
                    FaBelPos = null;
                    if (MdeRueckMeldung.ReferenzBelPosIdAg.GetValueOrDefault() > 0)
                        FaBelPos = FaBeleg.Positions.Find(p => p.BelAGPosID == MdeRueckMeldung.ReferenzBelPosIdAg);
                    if (FaBelPos == null)
                        FaBelPos = FaBeleg.Positions.Find(p => p.BelPosID == MdeRueckMeldung.ReferenzBelPosID);
                    vm.FaBelegPosition = FaBelPos;
                }
                lastOperMsg = await ProcessRmPauseEnd(vm, ZeitRmMode);
            }

            // Null arrives when the page closes with a result that is not a ValidationMessage,
            // because of the as cast.
            if (lastOperMsg == null)
                lastOperMsg = new ValidationMessage(ValidationMessageType.None);

            // Restart always clears order and position. In single-beleg mode it returns false, so
            // the loop ends after one round even on success.
            if (!Restart())
                return new ValidationMessage(ValidationMessageType.None);

            return lastOperMsg;
        }

        /// <summary>
        /// Builds the view model used by both the start page and the pause/end page; the caller
        /// adds the page-specific commands afterwards.
        /// </summary>
        PpsZeiterfassungViewModel CreateZeitErfassungViewModel()
        {
            PpsZeiterfassungViewModel vm = new PpsZeiterfassungViewModel
            {
                FaBeleg = FaBeleg,
                FaBelegPosition = FaBelPos,
                Mitarbeiter = Mitarbeiter.Matchcode,
                Navigation = _navigation,
            };

            vm.SelectFaBelegPositionCommand = new AsyncCommand(async () =>
            {
                try
                {
                    var dt = Application.Current.Resources["PpsZeitFaBelegPosition"] as DataTemplate;
                    // Only operation (AG) and workplace (AP) positions are offered for selection.
                    var faBelPositions = FaBeleg.Positions.Where(p =>
                        p.RessourceTyp == RessourcenListeTypArbeitsgang ||
                        p.RessourceTyp == RessourcenListeTypArbeitsplatz).ToList();

                    var faBelPos = await _navigation.NavigateToList<FaBelegPositionItem>(AppResources.CaptionSelectBelegPosition, dt, faBelPositions);
                    if (faBelPos != null)
                    {
                        var request = _belegartenEventsService.GetRequest(BelegartenSubmitEvents.SubmitArbeitsgang, this);
                        // The operation number comes from the page's text field, not from the
                        // chosen position; the position is applied only if the submit event
                        // validates.
                        request.Arbeitsgangnummer = vm.BelegPositionBezeichnung;
                        request.FaBelPosID = faBelPos.BelPosID;
                        request.FaBelID = faBelPos.BelID;

                        if (await ValidateEvent(request))
                        {
                            // Only the view model's position changes here; the builder's FaBelPos
                            // keeps its value.
                            vm.FaBelegPosition = faBelPos;
                        }
                    }
                }
                catch (Exception ex)
                {
                    new MdeBaseViewModel(_navigation).ShowError(ex.Message);
                }
            });
            return vm;
        }
        #region Create/Edit Zeit Rückmeldung

        /// <summary>
        /// Resource type codes that limit position lists and lookups to operations and workplaces.
        /// </summary>
        const string RessourcenListeTypArbeitsgang = "AG";
        const string RessourcenListeTypArbeitsplatz = "AP";

        /// <summary>
        /// Pushes the order list page and awaits its ClosedTask. Returns the chosen order and
        /// optional position, or null on error, on cancel, or for a result of another type.
        /// </summary>
        public async Task<Tuple<FaBelegItem, FaBelegPositionItem>> RequestFaBelegZeit(string mitarbeiterNummer, ZeitRmMode mode)
        {
            try
            {
                // A null list from the provider is treated as empty so the page still opens.
                var belege = await _faBelegService.GetFaBelegeZeits(mitarbeiterNummer) ?? new List<FaBelegZeitItem>();
                var vm = new PpsZeiterfassungListViewModel
                {
                    FaBelege = belege.ToList(),
                    Mitarbeiter = Mitarbeiter.Matchcode,
                    Mode = mode,
                    MdeBelegkennzeichen = MdeBelegart.Kennzeichen,
                };

                // A second pick or scan while the list is popping is ignored.
                var selected = false;
                vm.SelectCommand = new AsyncCommand<FaBelegZeitItem>(async (FaBelegZeitItem item) =>
                {
                    // Validation runs before the flag is checked, so a rejected pick leaves
                    // selected false and the user can pick again.
                    var faTupple = await SubmitFertigungsauftag(item.BelId, vm.FaBelegeFilterPosition, Mitarbeiter.Nummer);
                    if (faTupple == null) return;

                    if (selected) return;
                    selected = true;
                    await _navigation.PopAsync();
                    // Completes the await at the end of this method with the chosen tuple.
                    vm._taskCompletionSource.SetResult(faTupple);
                });

                // Replaces the builder's Mitarbeiter, so later records and order lookups in this
                // round use the new employee; the list is reloaded with the current filter.
                vm.SwitchMitarbeiterCommand = new AsyncCommand(async () =>
                {
                    var selectMitarbeiter = new MitarbeiterDataProvider(_navigation);
                    var mitarbeiter = await selectMitarbeiter.SelectMitarbeiter();

                    if (mitarbeiter == null)
                        return;

                    Mitarbeiter = mitarbeiter;
                    vm.Mitarbeiter = Mitarbeiter.Matchcode;

                    var bels = await _faBelegService.GetFaBelegeZeits(Mitarbeiter.Nummer, vm.FaBelegeFilter) ?? new List<FaBelegZeitItem>();
                    vm.FaBelege = bels.ToList();

                    // Reapplies the current mode to the freshly replaced list.
                    vm.SetModeCommand.Execute(vm.Mode);

                    new MdeBaseViewModel().ShowSuccess(string.Format("Mitarbeiter {0} gewechselt", vm.Mitarbeiter));
                });

                vm.SubmitFaInputCommand = new AsyncCommand(async () =>
                {
                    try
                    {
                        // Waits 350 ms, then polls every 100 ms while the list is still filtering,
                        // so the filter text is final before it is read.
                        await Task.Delay(350);
                        while (vm.Filtering)
                            await Task.Delay(100);

                        if (vm.FaBelegeFilter != null || vm.FaBelegeFilterPosition != null)
                        {
                            // A non-blank position filter is preferred over the order filter as
                            // the input sent to the event.
                            var faBelegeFilterPositionInput = !string.IsNullOrWhiteSpace(vm.FaBelegeFilterPosition) ? vm.FaBelegeFilterPosition : vm.FaBelegeFilter;
                            var response = await ProcessUserInputEvent(BelegartenUserInputEvents.UserInputFertigungsauftrag, faBelegeFilterPositionInput);

                            if (response != null)
                            {
                                // Builds a filter from the event response; for example, FaBelID
                                // 120 and FaBelPosID 3 give "120/3". A position id without an
                                // order id is ignored, and with neither the typed filter is kept.
                                string faBelegeFilter = null;
                                if (response.FaBelID > 0)
                                    faBelegeFilter = response.FaBelID.ToString();
                                if (response.FaBelPosID > 0 && !string.IsNullOrWhiteSpace(faBelegeFilter))
                                    faBelegeFilter += string.Format("/{0}", response.FaBelPosID); ;

                                if (!string.IsNullOrWhiteSpace(faBelegeFilter))
                                {
                                    vm.FaBelegeFilter = faBelegeFilter;
                                    faBelegeFilterPositionInput = faBelegeFilter;
                                }
                            }

                            // Only with auto-confirm does a scan submit the order at once;
                            // otherwise only the filter text is updated.
                            if (MdeBelegart.IstEmpfaengerAutoBestaetigenBool)
                            {
                                var input = HangleScannerInput(faBelegeFilterPositionInput);
                                if (input == null)
                                {
                                    new MdeBaseViewModel(_navigation).ShowError(AppResources.ErrorInvalidInput);
                                }
                                else
                                {
                                    // A scan without a position, such as "120", passes null, so
                                    // SubmitFertigungsauftag may choose a position automatically.
                                    var faBelegeFilterPosition = (input.Item2 > 0) ? string.Format("{0}/{1}", input.Item1, input.Item2) : null;
                                    var faTupple = await SubmitFertigungsauftag(input.Item1, faBelegeFilterPosition, Mitarbeiter.Nummer);
                                    if (faTupple == null) return;

                                    if (selected) return;
                                    selected = true;
                                    await _navigation.PopAsync();
                                    vm._taskCompletionSource.SetResult(faTupple);
                                }
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        new MdeBaseViewModel(_navigation).ShowError(ex.Message);
                    }
                });

                // Reloads the list with the current filter and reapplies the mode.
                vm.RequeryDataCommand = new AsyncCommand(async () =>
                {
                    var bels = await _faBelegService.GetFaBelegeZeits(Mitarbeiter.Nummer, vm.FaBelegeFilter) ?? new List<FaBelegZeitItem>();
                    vm.FaBelege = bels.ToList();
                    vm.SetModeCommand.Execute(vm.Mode);
                });

                // A non-Admin list switches to PauseOrEnd if any order has a running duration
                // whose running record has a blank belegart code or this belegart's code, so
                // running records of other belegarten do not count.
                if ((mode != ZeitRmMode.Admin) && belege.Any(b => (!String.IsNullOrWhiteSpace(b.CurrentRunningDuration)) && (String.IsNullOrWhiteSpace(b.GetRunningZeitRueckmeldung?.MdeBelegkennzeichen) || b.GetRunningZeitRueckmeldung?.MdeBelegkennzeichen == MdeBelegart.Kennzeichen)))
                    mode = ZeitRmMode.PauseOrEnd;

                vm.SetModeCommand.Execute(mode);
                await _navigation.PushAsync(new FaBelegZeitListPage(vm));
                // Suspends until a select or scan command sets the task source's result.
                return await vm.ClosedTask as Tuple<FaBelegItem, FaBelegPositionItem>;
            }
            catch (Exception ex)
            {
                new MdeBaseViewModel(_navigation).ShowError(ex.Message);
                return null;
            }
        }

        /// <summary>
        /// Opens the start page; the start time is reset to now when the page opens, replacing the
        /// time set at creation.
        /// </summary>
        async Task<ValidationMessage> ProcessRmStart(PpsZeiterfassungViewModel vm)
        {
            MdeRueckMeldung.DatumZeitStart = DateTime.Now.StripMilliseconds();

            vm.SetRueckmeldung(MdeRueckMeldung, ZeitRmMode.Start);

            // Start and set-up (Ruesten) share StartZeiterfassung and differ only in the mode used
            // to build the record.
            vm.StartCommand = new AsyncCommand(async () =>
            {
                await StartZeiterfassung(vm, ZeitErfassungMode.Start);
            });

            vm.RuestenCommand = new AsyncCommand(async () =>
            {
                await StartZeiterfassung(vm, ZeitErfassungMode.Ruesten);
            });

            vm.SubmitFaInputCommand = new AsyncCommand(async () =>
            {
                // IsBusy blocks a second scan from running while the first is still awaiting;
                // the scan that set it resets it in finally on every path.
                if (vm.IsBusy)
                    return;

                try
                {
                    vm.IsBusy = true;
                    // The user-input event may replace the typed text with its own Input before it
                    // is parsed.
                    var response = await ProcessUserInputEvent(BelegartenUserInputEvents.UserInputArbeitsgang, vm.BelegPositionBezeichnung);
                    if (response != null)
                    {
                        if (!String.IsNullOrWhiteSpace(response.Input))
                        {
                            vm.BelegPositionBezeichnung = response.Input;
                        }
                    }
                    var input = HangleScannerInput(vm.BelegPositionBezeichnung);
                    if (input == null)
                    {
                        new MdeBaseViewModel(_navigation).ShowError(AppResources.ErrorInvalidInput);
                        vm.BelegPositionBezeichnung = null;
                        return;
                    }

                    // The scan must name the order already open on this page; any other order is
                    // rejected and the field cleared.
                    if (input.Item1 != FaBeleg.BelId)
                    {
                        new MdeBaseViewModel(_navigation).ShowError(AppResources.ErrorInvalidInput);
                        vm.BelegPositionBezeichnung = null;
                        return;
                    }

                    FaBelegPositionItem faBelPos = null;
                    // A position of 0 means an order-only scan: faBelPos stays null, and if the
                    // event validates, the current position is cleared.
                    if (input.Item2 > 0)
                    {
                        // Matches either the position id or the operation-position id.
                        faBelPos = FaBeleg.Positions.Find(p =>
                            (p.BelPosID == input.Item2) || (p.BelAGPosID == input.Item2));

                        if (faBelPos == null)
                        {
                            new MdeBaseViewModel(_navigation).ShowError(AppResources.ErrorFaBelegPositionInitFailed);
                            vm.BelegPositionBezeichnung = null;
                            return;
                        }

                        if (!await Validator.Validate(faBelPos))
                        {
                            new MdeBaseViewModel(_navigation).ShowError(AppResources.ErrorFaBelegPositionInitFailed);
                            vm.BelegPositionBezeichnung = null;
                            return;
                        }
                    }

                    var request = _belegartenEventsService.GetRequest(BelegartenSubmitEvents.SubmitArbeitsgang, this);
                    request.Input = vm.BelegPositionBezeichnung;
                    request.Arbeitsgangnummer = vm.BelegPositionBezeichnung;
                    if (faBelPos != null)
                        request.FaBelPosID = faBelPos.BelPosID;
                    request.FaBelID = FaBeleg.BelId;

                    // Builder and page state change only after the event validates, so a rejected
                    // scan leaves the previous position in place.
                    if (await ValidateEvent(request))
                    {
                        FaBelPos = faBelPos;
                        vm.FaBelegPosition = faBelPos;
                    }

                }
                catch (Exception ex)
                {
                    new MdeBaseViewModel(_navigation).ShowError(ex.Message);
                }
                finally
                {
                    // Runs on every path, including early returns, so focus returns to the input
                    // after each scan.
                    vm.SetFocus?.Invoke(null);
                    vm.IsBusy = false;
                }
            });

            await _navigation.PushAsync(new FaBelegZeitStartPage(vm));
            // Resolves when StartZeiterfassung completes the task source, or with another result
            // if the page closes in another way.
            return await vm.ClosedTask as ValidationMessage;
        }

        /// <summary>
        /// Order of steps: build the record from the page, validate it, validate the start or
        /// set-up event, save it, then close the page. Any failure returns early and leaves the
        /// page open.
        /// </summary>
        async Task StartZeiterfassung(PpsZeiterfassungViewModel vm, ZeitErfassungMode zeitErfassungMode)
        {
            vm.ToRueckmeldung(zeitErfassungMode);

            if (!await Validator.Validate(vm.MdeRueckMeldung)) return;

            var requestName = zeitErfassungMode == ZeitErfassungMode.Start ?
                BelegartenSubmitEvents.SubmitZeitErfassungStart :
                BelegartenSubmitEvents.SubmitZeitErfassungRuesten;

            var request = _belegartenEventsService.GetRequest(requestName, this);
            request.Arbeitsgangnummer = vm.MdeRueckMeldung.Arbeitsplatznummer;
            request.FaBelPosID = vm.MdeRueckMeldung.ReferenzBelPosID;
            request.FaBelID = vm.MdeRueckMeldung.ReferenzBelID;

            if (!await ValidateEvent(request))
                return;

            // The saved record replaces the builder's record; a null result from the provider
            // keeps the page open.
            MdeRueckMeldung = await _faBelegService.SaveMdeRueckmeldung(vm.MdeRueckMeldung);
            if (MdeRueckMeldung == null) return;

            // A second start while the page is popping is ignored.
            if (vm._closed) return;
            vm._closed = true;
            await _navigation.PopAsync();
            // The Success message makes StartWorkflow run another round.
            vm._taskCompletionSource.SetResult(new ValidationMessage(ValidationMessageType.Success, "Zeiterfassung gestartet."));
        }

        /// <summary>
        /// Opens the pause/end page. Properties with value -1 make the matching fields read-only.
        /// Setup errors are shown, but the page still opens with whatever was set.
        /// </summary>
        async Task<ValidationMessage> ProcessRmPauseEnd(PpsZeiterfassungViewModel vm, ZeitRmMode mode)
        {
            try
            {
                vm.Validator = Validator;
                vm.MengeReadonly = MdeBelegart.GetProperty<short>(MdeBelegartenItem.Properties.MengeReadOnly) == (short)-1;
                vm.MengeGutReadonly = MdeBelegart.GetProperty<short>(MdeBelegartenItem.Properties.GutMengeReadOnly) == (short)-1;
                vm.StartReadonly = MdeBelegart.GetProperty<short>(MdeBelegartenItem.Properties.StartreadOnly) == (short)-1;
                vm.EndReadonly = MdeBelegart.GetProperty<short>(MdeBelegartenItem.Properties.EndreadOnly) == (short)-1;
                vm.DurationReadonly = MdeBelegart.GetProperty<short>(MdeBelegartenItem.Properties.DurationreadOnly) == (short)-1;
                vm.SetRueckmeldung(MdeRueckMeldung, mode);

                // Negative suggestions are clamped to 0, and the good quantity starts equal to the
                // total; for example, -2 gives 0 for both.
                vm.Menge = await MengeVorschlagHandlerZeitPps.SuggestMenge(this);
                if (vm.Menge < 0) vm.Menge = 0;
                vm.MengeGut = vm.Menge;

                if (vm.Menge > 0)
                {
                    // A copy of the current culture with no group separator is used because the
                    // current culture may be read-only. For example, 1234.5 with two stock
                    // decimals in a German culture shows "1234,50".
                    var ci = (System.Globalization.CultureInfo)System.Globalization.CultureInfo.CurrentCulture.Clone();
                    ci.NumberFormat.NumberGroupSeparator = "";

                    vm.MengeShown = vm.Menge.GetValueOrDefault().ToString(string.Format("N{0}", vm.FaBeleg.DezimalstellenLager), ci);
                    vm.MengeGutShown = vm.MengeGut.GetValueOrDefault().ToString(string.Format("N{0}", vm.FaBeleg.DezimalstellenLager), ci);
                }
            }
            catch (Exception ex)
            {
                new MdeBaseViewModel(_navigation).ShowError(ex.Message);
            }
            finally
            {
                vm.SetFocus?.Invoke(null);
            }

            // Pause saves the record built in Start mode without any submit event validation, then
            // closes with a success message.
            vm.PauseCommand = new AsyncCommand(async () =>
            {
                vm.ToRueckmeldung(ZeitErfassungMode.Start);

                if (!await Validator.Validate(vm.MdeRueckMeldung))
                    return;

                MdeRueckMeldung = await _faBelegService.SaveMdeRueckmeldung(vm.MdeRueckMeldung);
                if (MdeRueckMeldung == null) return;

                if (vm._closed) return;
                vm._closed = true;
                await _navigation.PopAsync();
                vm._taskCompletionSource.SetResult(new ValidationMessage(ValidationMessageType.Success, "Zeitrueckmeldung gespeichert"));
            });

            // Same scan handling as on the start page, applied to the pause/end page.
            vm.SubmitFaInputCommand = new AsyncCommand(async () =>
            {
                if (vm.IsBusy)
                    return;

                try
                {
                    vm.IsBusy = true;
                    var response = await ProcessUserInputEvent(BelegartenUserInputEvents.UserInputArbeitsgang, vm.BelegPositionBezeichnung);
                    if (response != null)
                    {
                        if (!String.IsNullOrWhiteSpace(response.Input))
                        {
                            vm.BelegPositionBezeichnung = response.Input;
                        }
                    }
                    var input = HangleScannerInput(vm.BelegPositionBezeichnung);
                    if (input == null)
                    {
                        new MdeBaseViewModel(_navigation).ShowError(AppResources.ErrorInvalidInput);
                        vm.BelegPositionBezeichnung = null;
                        return;
                    }

                    if (input.Item1 != FaBeleg.BelId)
                    {
                        new MdeBaseViewModel(_navigation).ShowError(AppResources.ErrorInvalidInput);
                        vm.BelegPositionBezeichnung = null;
                        return;
                    }

                    FaBelegPositionItem faBelPos = null;
                    if (input.Item2 > 0)
                    {
                        faBelPos = FaBeleg.Positions.Find(p =>
                            (p.BelPosID == input.Item2) || (p.BelAGPosID == input.Item2));

                        if (faBelPos == null)
                        {
                            new MdeBaseViewModel(_navigation).ShowError(AppResources.ErrorFaBelegPositionInitFailed);
                            vm.BelegPositionBezeichnung = null;
                            return;
                        }

                        if (!await Validator.Validate(faBelPos))
                        {
                            new MdeBaseViewModel(_navigation).ShowError(AppResources.ErrorFaBelegPositionInitFailed);
                            vm.BelegPositionBezeichnung = null;
                            return;
                        }
                    }

                    var request = _belegartenEventsService.GetRequest(BelegartenSubmitEvents.SubmitArbeitsgang, this);
                    request.Input = vm.BelegPositionBezeichnung;
                    request.Arbeitsgangnummer = vm.BelegPositionBezeichnung;
                    if (faBelPos != null)
                        request.FaBelPosID = faBelPos.BelPosID;
                    request.FaBelID = FaBeleg.BelId;

                    if (await ValidateEvent(request))
                    {
                        FaBelPos = faBelPos;
                        vm.FaBelegPosition = faBelPos;
                    }
                }
                catch (Exception ex)
                {
                    new MdeBaseViewModel(_navigation).ShowError(ex.Message);
                }
                finally
                {
                    vm.SetFocus?.Invoke(null);
                    vm.IsBusy = false;
                }
            });

            // Pushes pending text input through the page's submit commands before the record is
            // built; with a read-only good quantity, the shown value is forced to "0" first.
            vm.StopCommand = new AsyncCommand(async () =>
            {
                ((ICommand)vm.SubmitMengeCommand)?.Execute(null);
                if (vm.MengeGutReadonly)
                {
                    vm.MengeGutShown = "0";
                }

                ((ICommand)vm.SubmitMengeGutCommand)?.Execute(null);
                // End text such as "14:30" parses to 14 hours 30 minutes; blank or unparseable
                // text leaves End unchanged.
                if (!string.IsNullOrWhiteSpace(vm.EndText) && TimeSpan.TryParse(vm.EndText, out var result))
                    vm.End = result;
                ((ICommand)vm.SubmitEndTimeCommand)?.Execute(null);

                vm.ToRueckmeldung(ZeitErfassungMode.Ende);

                if (!await Validator.Validate(vm.MdeRueckMeldung))
                    return;

                var request = _belegartenEventsService.GetRequest(BelegartenSubmitEvents.SubmitZeitErfassungEnde, this);
                request.Arbeitsgangnummer = vm.MdeRueckMeldung.Arbeitsplatznummer;
                request.FaBelPosID = vm.MdeRueckMeldung.ReferenzBelPosID;
                request.FaBelID = vm.MdeRueckMeldung.ReferenzBelID;
                // The end event receives the record's id as text in Input.
                request.Input = vm.MdeRueckMeldung.MdeRueckMeldungID.ToString();

                if (!await ValidateEvent(request))
                {
                    return;
                }

                MdeRueckMeldung = await _faBelegService.SaveMdeRueckmeldung(vm.MdeRueckMeldung);
                if (MdeRueckMeldung == null) return;

                if (vm._closed) return;
                vm._closed = true;
                await _navigation.PopAsync();
                vm._taskCompletionSource.SetResult(new ValidationMessage(ValidationMessageType.Success, "Zeiterfassung beendet."));
            });


            await _navigation.PushAsync(new FaBelegZeitPauseEndPage(vm));
            // Resolves with the pause or stop message, or with null if the page closes with a
            // result of another type.
            var result = await vm.ClosedTask as ValidationMessage;
            return result;
        }

        #endregion Create/Edit Zeit Rückmeldung

        /// <summary>
        /// Returns whether the workflow loop should run another round.
        /// </summary>
        private bool Restart()
        {
            FaBeleg = null;
            FaBelPos = null;

            if (MdeBelegart.MultiBelegModus == MultiBelegMode.SingleBeleg)
                return false;

            // With ShowMitarbeiterWorkflow at -1 the employee is kept for the next round; any
            // other value forces a new lookup.
            if (MdeBelegart.GetProperty<short>(MdeBelegartenItem.Properties.ShowMitarbeiterWorkflow) != (short)-1)
                Mitarbeiter = null;

            return true;
        }

        /// <summary>
        /// Accepts "order" or "order/position". For example, "120" gives (120, 0), "120/3" and
        /// "*120/3*" give (120, 3), and "120/3/1", "abc" or "*120*" give null. Asterisks are
        /// stripped only in the slash form.
        /// </summary>
        private static Tuple<int, int> HangleScannerInput(string input)
        {
            if (string.IsNullOrWhiteSpace(input))
                return null;

            if (int.TryParse(input, out int faBelID))
                return new Tuple<int, int>(faBelID, 0);

            if (!input.Contains("/"))
                return null;

            var split = input.Replace("*", "").Split('/');
            if (split.Length != 2)
                return null;

            if (!int.TryParse(split[0], out faBelID))
                return null;

            if (!int.TryParse(split[1], out int faBelPosID))
                return null;

            return new Tuple<int, int>(faBelID, faBelPosID);
        }

        /// <summary>
        /// Loads the order for the employee and validates it, then validates the order event. It
        /// then resolves a position, validates that position, and validates a second event carrying
        /// the position. Any failure returns null so the list stays open.
        /// </summary>
        private async Task<Tuple<FaBelegItem, FaBelegPositionItem>> SubmitFertigungsauftag(int belId, string faBelegeFilterPosition, string mitarbeiternummer)
        {
            try
            {
                var faBelegItem = await _faBelegService.GetFaBeleg4Zeit(belId, mitarbeiternummer);
                if (!await Validator.Validate(faBelegItem))
                    return null;

                if (!await ValidateEvent(BelegartenSubmitEvents.SubmitFertigungsauftrag, faBelegItem.BelId.ToString()))
                    return null;

                FaBelegPositionItem faBelPos = null;

                if (!string.IsNullOrWhiteSpace(faBelegeFilterPosition) && faBelegeFilterPosition.Contains("/"))
                {
                    // A non-numeric part after the slash leaves belPosId at 0, so no position is
                    // chosen.
                    int.TryParse(faBelegeFilterPosition.Split('/')[1], out int belPosId);
                    if (belPosId > 0)
                    {
                        faBelPos = faBelegItem.Positions.Find(p =>
                            ((p.RessourceTyp == RessourcenListeTypArbeitsgang) || (p.RessourceTyp == RessourcenListeTypArbeitsplatz)) &&
                            ((p.BelAGPosID == belPosId) || (p.BelPosID == belPosId)));
                    }
                }
                else if (MdeBelegart.GetProperty<short>(MdeBelegartenItem.Properties.AutomatischeEingabe) != 0)
                    faBelPos = faBelegItem.Positions.Find(p => 
                        ((p.RessourceTyp == RessourcenListeTypArbeitsgang) || (p.RessourceTyp == RessourcenListeTypArbeitsplatz)) && 
                        (p.SollStueckzeit.GetValueOrDefault() > p.IstStueckzeit.GetValueOrDefault()));

                if (faBelPos != null)
                {
                    // A position that fails validation rejects the whole order, not just the
                    // position.
                    if (!await Validator.Validate(faBelPos))
                    {
                        new MdeBaseViewModel(_navigation).ShowError(string.Format(AppResources.ErrorFaBelegInitFailed, faBelegItem.BelId));
                        return null;
                    }
                }

                var request = _belegartenEventsService.GetRequest(BelegartenSubmitEvents.SubmitFertigungsauftrag, this);
                request.Input = faBelegeFilterPosition;
                if (faBelPos != null)
                    request.FaBelPosID = faBelPos.BelPosID;
                request.FaBelID = faBelegItem.BelId;

                if (!await ValidateEvent(request))
                    return null;

                return new Tuple<FaBelegItem, FaBelegPositionItem>(faBelegItem, faBelPos);
            }
            catch (Exception ex)
            {
                // Any exception during loading or validation is shown and yields null, like a
                // rejected order.
                new MdeBaseViewModel(_navigation).ShowError(ex.Message);
                return null;
            }
        }
    }
}
