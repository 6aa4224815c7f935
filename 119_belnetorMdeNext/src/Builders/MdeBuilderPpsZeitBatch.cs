/*
 * Runs a repeating time-recording workflow for batches of production operations. StartWorkflow
 * calls ProcessWorkflow in a loop. Each pass makes sure an employee is chosen, shows that
 * employee's started batches next to fresh templates for every operation, and then opens a start
 * page or an end page depending on whether the picked entry is new. Each page is pushed onto the
 * navigation stack, and the builder awaits the view model's ClosedTask; the page's command
 * completes that task after saving the batch and popping the page. The employee and the picked
 * operation stay on the builder between passes, so later passes skip the employee prompt.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Threading.Tasks;
using belnetor.Mde.Next.ViewModels;
using Xamarin.Forms;
using belnetor.Mde.Next.Views;
using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.Services;
using belnetor.Mde.Next.DataProviders;
using belnetor.Mde.Next.Validators;
using MvvmHelpers.Commands;
using belnetor.Mde.Next.Resources;

namespace belnetor.Mde.Next.Builders {
    public class MdeBuilderPpsZeitBatch : MdeBelegBuilderBase {

        /// <summary>
        /// The four providers are created once in the constructor from the same navigation object
        /// and are reused on every pass of the loop.
        /// </summary>
        internal readonly MitarbeiterService _mitarbeiterService;
        internal readonly FaBelegeDataProvider _faBelegService;
        internal readonly PpsArbeitsgaengeDataProvider _agService;
        internal readonly ZeitRueckmeldungenDataProvider _zeitRmService;

        /// <summary>
        /// Arbeitsgang and ArbeitsgangItem are copied from the batch picked in ProcessWorkflow and
        /// read later by RequestFaBelege for its subtitle and view model, so they stay null until a
        /// batch has been picked.
        /// </summary>
        internal string Arbeitsgang { get; set; }
        internal PpsArbeitsgaengeItem ArbeitsgangItem { get; set; }
        /// <summary>
        /// Set by the first prompt in ProcessWorkflow or replaced by the switch command in the
        /// batch list; OpenStart, OpenEnd, CreateBatchRueckmeldung and RequestFaBelege dereference
        /// it without a null check.
        /// </summary>
        public MitarbeiterItem Mitarbeiter { get; set; }



        public MdeBuilderPpsZeitBatch(INavigation navigation, MdeBelegartenItem belegart) : base(navigation, belegart) {

            _mitarbeiterService = new MitarbeiterService(navigation);
            _faBelegService = new FaBelegeDataProvider(navigation);
            _agService = new PpsArbeitsgaengeDataProvider(navigation);
            _zeitRmService = new ZeitRueckmeldungenDataProvider(navigation);
        }

        /// <summary>
        /// Adds five validators after the base set; the same Validator object is later handed to
        /// the employee prompt and to the end page view model.
        /// </summary>
        protected override void InitValidators() {

            base.InitValidators();
            Validator.AddValidator(new MitarbeiterValidator());
            Validator.AddValidator(new FaBelegNotBeendetEingelastetValidator());
            Validator.AddValidator(new FaBelegPositionArbeitsgangArbeitsplatzValidator());
            Validator.AddValidator(new MdeRueckmeldungMengeNotNullValidator());
            Validator.AddValidator(new MdeRueckmeldungEndDateValidator());
        }

        /// <summary>
        /// The loop continues only while a pass returns a Success message. A None message from a
        /// cancelled prompt or list, or a null, ends the workflow, and so does any exception, after
        /// its message is shown.
        /// </summary>
        public override async Task StartWorkflow() {

            try {

                // user may swap back from form page - evaluate that here  
                ValidationMessage resultMessage = null;
                do {

                    // The previous result is passed back in so that its success text is displayed
                    // before the next list opens.
                    resultMessage = await ProcessWorkflow(resultMessage);
                } while (resultMessage != null && resultMessage.Type == ValidationMessageType.Success);

            } catch (Exception ex) {

                new MdeBaseViewModel(_navigation).ShowError(ex.Message);
            }
        }

        private async Task<ValidationMessage> ProcessWorkflow(ValidationMessage msg) {

            if (msg != null)
                new MdeBaseViewModel().ShowSuccess(msg.Message);

            if (Mitarbeiter == null) {

                // lookupFromUser is true only when property 10092 of the Belegart equals -1; the
                // flag is handed to RequestMitarbeiter unchanged.
                var lookupFromUser = MdeBelegart.GetProperty<short>(10092) == -1;
                Mitarbeiter = await _mitarbeiterService.RequestMitarbeiter(Validator, lookupFromUser);
                // A None-typed message is returned instead of null; either way the loop stops,
                // because only Success keeps it running.
                if (Mitarbeiter == null)
                    return new ValidationMessage(ValidationMessageType.None);
            }

            var rm = await RequestBatchRueckmeldung();
            if (rm == null)
                return new ValidationMessage(ValidationMessageType.None);

            Arbeitsgang = rm.Arbeitsgang;
            ArbeitsgangItem = rm.ArbeitsgangItem;

            // IsNew separates the templates built by CreateBatchRueckmeldung, which open the start
            // page, from already started batches, which open the end page.
            return rm.IsNew
                ? await OpenStart(rm)
                : await OpenEnd(rm);
        }

        /// <summary>
        /// Started batches of the employee come first, each with a command that shows its
        /// production orders read-only. They are followed by one new template row for every
        /// operation returned by GetAll, so an operation that already has a started batch also
        /// appears as a new row.
        /// </summary>
        private async Task<List<PpsZeiterfassungBatchItemViewModel>> GetZeitBatchRueckmeldungen(PpsZeitErfassungBatchListViewModel parent, string mitarbeiternummer) {

            var ags = await _agService.GetAll();
            var batches = await _zeitRmService.GetStartedBatches(mitarbeiternummer);
            var vmItems = batches.Select(_ => new PpsZeiterfassungBatchItemViewModel(parent) {
                BatchRueckmeldung = _,
                FasSelectedShowCommand = new AsyncCommand(async () => await RequestFaBelege(_, true))
            }).ToList();
            vmItems.AddRange(ags.Select(a => new PpsZeiterfassungBatchItemViewModel(parent) {
                BatchRueckmeldung = CreateBatchRueckmeldung(a)
            }));
            return vmItems;
        }

        /// <summary>
        /// The template gets Typ 1 and the current device, client and user. IstRuesten is -1 when
        /// ZeiterfassungModus is negative and 0 otherwise; for example, a mode of -2 gives -1 and a
        /// mode of 1 gives 0. Arbeitsplatznummer is filled from the operation's Arbeitsgangnummer.
        /// </summary>
        private MdeRueckmeldungBatchItem CreateBatchRueckmeldung(PpsArbeitsgaengeItem ag) {

            var rueckm = new MdeRueckMeldungenItem {

                New = true,
                MachineID = _settingsService.DeviceService.MachineId(),
                Mandant = _settingsService.Mandant,
                MdeErfasserStart = _settingsService.MdeUser.UserName,
                MdeBelegkennzeichen = MdeBelegart.Kennzeichen,
                Typ = 1,
                Mitarbeiternummer = Mitarbeiter.Nummer,
                IstRuesten = (short)(MdeBelegart.ZeiterfassungModus < 0 ? -1 : 0),
                DatumZeitStart = DateTime.Now.StripMilliseconds(),
                Arbeitsplatznummer = ag.Arbeitsgangnummer
            };

            return new MdeRueckmeldungBatchItem {
                ArbeitsgangItem = ag,
                TemplateRueckmeldung = rueckm
            };
        }

        /// <summary>
        /// Returns the batch item chosen in the list, or null when building or showing the list
        /// throws; the chosen item arrives through the view model's ClosedTask.
        /// </summary>
        public async Task<MdeRueckmeldungBatchItem> RequestBatchRueckmeldung() {

            try {

                var vm = new PpsZeitErfassungBatchListViewModel {
                    Mitarbeiter = Mitarbeiter.Matchcode
                };

                var zeitBatchRueckmeldungen = await GetZeitBatchRueckmeldungen(vm, Mitarbeiter.Nummer);

                // The page is popped before the result is set so that the awaiting workflow
                // continues with the list already closed; without a selected item nothing happens.
                // A second tap while the list is popping is ignored.
                var selected = false;
                vm.SelectCommand = new AsyncCommand(async () => {

                    try {

                        if (!(vm.ItemSelected is null)) {

                            if (selected) return;
                            selected = true;
                            await _navigation.PopAsync();
                            vm._taskCompletionSource.SetResult(vm.ItemSelected.BatchRueckmeldung);
                        }
                    } catch (Exception ex) {

                        new MdeBaseViewModel(_navigation).ShowError(ex.Message);
                    }
                });

                // Switching the employee also replaces the builder's Mitarbeiter, so the rest of
                // this pass and all later passes use the new employee. The rows and the list mode
                // are then rebuilt the same way as on the first opening.
                vm.SwitchMitarbeiterCommand = new AsyncCommand(async () => {

                    MitarbeiterItem mitarbeiter = await new MitarbeiterDataProvider(_navigation).SelectMitarbeiter();
                    if (mitarbeiter is null)
                        return;

                    Mitarbeiter = mitarbeiter;
                    vm.Mitarbeiter = Mitarbeiter.Matchcode;

                    var bels = await GetZeitBatchRueckmeldungen(vm, Mitarbeiter.Nummer);
                    vm.SetRueckmeldungenBatchItems(bels.ToList());

                    ZeitRuckmeldungBatchMode mode = bels.Exists(a => a.BatchRueckmeldung.IsNew == false)
                            ? ZeitRuckmeldungBatchMode.End
                            : ZeitRuckmeldungBatchMode.Start;

                    await vm.SetModeCommand.ExecuteAsync(mode);

                    new MdeBaseViewModel().ShowSuccess($"Mitarbeiter {vm.Mitarbeiter} gewechselt");
                });

                vm.SetRueckmeldungenBatchItems(zeitBatchRueckmeldungen);

                // If the employee has one started batch, at least one row has IsNew false and the
                // list opens in End mode; with none, only templates exist and it opens in Start
                // mode.
                var initMode = zeitBatchRueckmeldungen.Exists(a => a.BatchRueckmeldung.IsNew == false)
                    ? ZeitRuckmeldungBatchMode.End
                    : ZeitRuckmeldungBatchMode.Start;

                await vm.SetModeCommand.ExecuteAsync(initMode);

                // The page is pushed only after its items and mode are set, so it opens already
                // filled.
                await _navigation.PushAsync(new PpsZeiterfassungBatchListPage(vm));

                return (MdeRueckmeldungBatchItem)await vm.ClosedTask;
            } catch (Exception ex) {

                new MdeBaseViewModel(_navigation).ShowError(ex.Message);
                return null;
            }            
        }

        public async Task<ValidationMessage> OpenStart(MdeRueckmeldungBatchItem rm) {

            // Joins the employee number and matchcode with the separator resource and leaves out
            // blank parts; for example, number "42" with a blank matchcode gives just "42".
            string[] inAr = { Mitarbeiter.Nummer, Mitarbeiter.Matchcode };
            var subTitle = string.Join(AppResources.TrennzeichenPunkt,
                                inAr.Where(a => !string.IsNullOrWhiteSpace(a)).ToArray()
                                );

            var vm = new PpsZeitErfassungBatchViewModel(MdeBelegart.ZeiterfassungModusCheckValue, MdeBelegart) {
                BatchRueckmeldung = rm,
                Title = subTitle
            };

            var started = false;
            vm.StartCommand = new AsyncCommand(async () => {

                // With check value 3, production orders must be picked before starting. Cancelling
                // the pick returns null, which leaves the page open and saves nothing.
                if (MdeBelegart.ZeiterfassungModusCheckValue == 3) {

                    var belids = await RequestFaBelege(rm, false);
                    if (belids is null)
                        return;

                    rm.SetFaBelIds(belids);
                }

                // The batch is synchronised with its template before SaveBatch, and in that order.
                rm.SyncWithTemplate();

                await _zeitRmService.SaveBatch(rm);

                // The flag lets only the first run pop the page and complete the task; completing
                // the same TaskCompletionSource twice would throw.
                if (started) return;
                started = true;
                await _navigation.PopAsync();
                vm._taskCompletionSource.SetResult(new ValidationMessage(ValidationMessageType.Success, "Zeiterfassung gestartet."));
            });

            await _navigation.PushAsync(new PpsZeiterfassungBatchStartPage(vm));

            // The message returned here becomes the input of the next loop pass.
            return (ValidationMessage)await vm.ClosedTask;
        }

        public async Task<ValidationMessage> OpenEnd(MdeRueckmeldungBatchItem rm) {

            string[] inAr = { Mitarbeiter.Nummer, Mitarbeiter.Matchcode };
            var subTitle = string.Join(AppResources.TrennzeichenPunkt,
                                inAr.Where(a => !string.IsNullOrWhiteSpace(a)).ToArray()
                                );

            // The title is the translated Belegart name. Each read-only flag is true only when its
            // Belegart property equals -1.
            PpsZeitErfassungBatchViewModel vm = new PpsZeitErfassungBatchViewModel(
                MdeBelegart.ZeiterfassungModusCheckValue, MdeBelegart) {

                BatchRueckmeldung = rm,
                Title = _settingsService.GetTranslation(MdeBelegart.Bezeichnung),
                Subtitle = subTitle,
                Validator = Validator,

                MengeReadonly = MdeBelegart.GetProperty<short>(10070) == -1,
                MengeGutReadonly = MdeBelegart.GetProperty<short>(10071) == -1,
                StartReadonly = MdeBelegart.GetProperty<short>(10073) == -1,
                EndReadonly = MdeBelegart.GetProperty<short>(10074) == -1,
                DurationReadonly = MdeBelegart.GetProperty<short>(10072) == -1,
            };

            try {

                // 1 or more fertigunsauftrage
                IEnumerable<FaBelegItem> fabelege = await _faBelegService.GetFaBelege(rm.Rueckmeldungen.Select(a => a.ReferenzBelID).ToArray());

                // A negative suggested quantity is clamped to 0, and the good quantity starts out
                // equal to the quantity.
                vm.Menge = await MengeVorschlagHandlerZeitBatchPps.SuggestMenge(this, fabelege);
                if (vm.Menge < 0)
                    vm.Menge = 0;

                vm.MengeGut = vm.Menge;
                // The shown texts are set only for positive quantities. With a cleared group
                // separator in a German culture and a largest DezimalstellenLager of 3, a quantity
                // of 1234.5 shows as "1234,500". When no orders were found, 2 decimal places are
                // used.
                if (vm.Menge > 0) {

                    /// format und mit trenner anzeigen, keine tasaendtrenner bei text-setter
                    var ci = (CultureInfo)CultureInfo.CurrentCulture.Clone();
                    ci.NumberFormat.NumberGroupSeparator = "";

                    var nks = !fabelege.Any() ? 2 : fabelege.Max(a => a.DezimalstellenLager);
                    vm.MengeShown = vm.Menge.GetValueOrDefault().ToString($"N{nks}", ci);
                    vm.MengeGutShown = vm.MengeGut.GetValueOrDefault().ToString($"N{nks}", ci);
                }

                // If anything above throws, End and the shown quantities may stay unset, but
                // SetFocus still runs in the finally block.
                vm.End = DateTime.Now.TimeOfDay;

            } catch (Exception ex) {

                new MdeBaseViewModel(_navigation).ShowError(ex.Message);
            } finally {
                vm.SetFocus?.Invoke(null);
            }

            var stopped = false;
            vm.StopCommand = new AsyncCommand(async () => {

                // With check value 4, production orders must be picked before stopping; a
                // cancelled pick leaves the page open and saves nothing.
                if (MdeBelegart.ZeiterfassungModusCheckValue == 4) {

                    var belids = await RequestFaBelege(rm, false);
                    if (belids is null)
                        return;

                    rm.SetFaBelIds(belids);
                }

                // sync batch with vm
                vm.ToRueckmeldung();

                // The values are copied from the view model into the batch before the template
                // sync and the save, so the entered quantities and times are the ones that get
                // stored.
                rm.SyncWithTemplate();

                await _zeitRmService.SaveBatch(rm);

                if (stopped) return;
                stopped = true;
                await _navigation.PopAsync();
                vm._taskCompletionSource.SetResult(new ValidationMessage(ValidationMessageType.Success, "Zeiterfassung beendet."));
            });

            await _navigation.PushAsync(new PpsZeiterfassungBatchEndPage(vm));

            return (ValidationMessage)await vm.ClosedTask;
        }

        /// <summary>
        /// Builds the order selection page. The full list holds the employee's orders, and the
        /// recorded list holds the batch rows with a positive ReferenzBelID. The result is the
        /// awaited selection, or null when the order provider returns null, which both callers
        /// treat as a cancel.
        /// </summary>
        public async Task<List<FaBelegZeitItem>> RequestFaBelege(MdeRueckmeldungBatchItem rm, bool readonlyMode) {

            string[] inAr = { ArbeitsgangItem?.Arbeitsgangnummer, ArbeitsgangItem?.Matchcode };
            var subTitle = string.Join(AppResources.TrennzeichenPunkt,
                                inAr.Where(a => !string.IsNullOrWhiteSpace(a)).ToArray()
                                );

            var vm = new PpsZeitBatchSelectFaViewModel(_navigation, this, Arbeitsgang, readonlyMode) {
                Title = AppResources.CaptionSelectFaBelege,
                Subtitle = subTitle
            };

            var b = await _faBelegService.GetFaBelegeZeits(Mitarbeiter.Nummer, null);
            if (b is null) {

                return null;
            }

            var belege = b.ToList();
            vm.SetStammFaBelege(belege, readonlyMode);

            var erfassedBelIds = rm.Rueckmeldungen.Where(a => a.ReferenzBelID > 0).Select(a => a.ReferenzBelID).ToList();
            var erfasst = new List<FaBelegZeitItem>();
            foreach (var item in erfassedBelIds) {

                // For example, if the batch references 5 and 9 and only 5 was loaded, the recorded
                // list holds the loaded item 5 plus a new item carrying only BelId 9.
                var bel = belege.Find(a => a.BelId == item);
                if (bel is null) {

                    erfasst.Add(new FaBelegZeitItem { BelId = item });
                    continue;
                }
                erfasst.Add(bel);
            }

            vm.SetErfasstFas(erfasst, readonlyMode);

            // The mode is read from vm.ErfasstFaBelege after SetErfasstFas, not from the local
            // list: Ende when anything is recorded, Mengenkorrektur otherwise.
            var mode = vm.ErfasstFaBelege.Any()
                ? PpsZeitSelectFaMode.Ende
                : PpsZeitSelectFaMode.Mengenkorrektur;

            await vm.SetModeCommand.ExecuteAsync(mode);

            await _navigation.PushAsync(new PpsZeiterfassungBatchSelectFaPage(vm));

            return (List<FaBelegZeitItem>)await vm.ClosedTask;
        }
    }
}
