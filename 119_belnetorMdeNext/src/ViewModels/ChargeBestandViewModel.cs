/*
 * Lets the user spread a document position's quantity across batches (Chargen) and hands the
 * chosen batches back to the caller. SetChargen fills a "soll" group and a "bestand" group of item
 * view models, and their Menge values drive RestMenge, Progress and the colours. Filter input is
 * throttled, passed through the builder's user-input event, and then used to narrow the grouped
 * list. AddCharge reads the filter as a barcode and then opens a known batch, adds a batch found
 * by the service, or pushes a new-batch page with a suggestion from GetVorschlagCharge. Submit
 * builds ResultRef, writes quantities to the parent position, pops the page and completes
 * _taskCompletionSource.
 */
using MvvmHelpers;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using System.Windows.Input;
using Xamarin.Forms;
using AppResources = belnetor.Mde.Next.Resources.AppResources;

using belnetor.Extensions.Data.FromSage;
using belnetor.Mde.Next.Services;
using MvvmHelpers.Commands;
using belnetor.Mde.Next.Builders;
using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.Controls;
using belnetor.Mde.Next.Views;

namespace belnetor.Mde.Next.ViewModels
{
    /// <summary>
    /// The constructor with arguments wires the commands and ResultRef. SetChargen must run
    /// afterwards before any batch lists hold data.
    /// </summary>
    public class ChargeBestandViewModel : MdeBaseViewModel
    {
        /// <summary>
        /// Builder and position are passed on to every item view model created here, and they are
        /// read for events, barcode code pages and colli rules.
        /// </summary>
        internal MdeBelegBuilderBase _mdeBuilder;
        internal MdeBelegPosition _mdePos;

        private ICommand _submitCommand;
        private ICommand _filterCommand;
        private ICommand _addChargeCommand;
        /// <summary>
        /// Set once Submit reaches navigation, so later submits return before popping again or
        /// setting the result twice.
        /// </summary>
        private bool _submitted;

        private string _chargeFilter;
        /// <summary>
        /// Target quantity that the sum of all item quantities is measured against in RestMenge and
        /// Progress.
        /// </summary>
        private decimal _sollMenge;

        /// <summary>
        /// Result handed to the caller by Submit. The constructor gives it the position as its
        /// Parent.
        /// </summary>
        public MdeBelegPositionReferenz ResultRef { get; set; }

        public ICommand SubmitCommand
        {
            get { return _submitCommand; }
            set
            {
                _submitCommand = value;
                OnPropertyChanged(nameof(SubmitCommand));
            }
        }

        /// <summary>
        /// Bound to the filter entry. It goes through ProcessFilterChargen, so typing is debounced
        /// before FilterChargen runs.
        /// </summary>
        public ICommand FilerCommand
        {
            get { return _filterCommand; }
            set
            {
                _filterCommand = value;
                OnPropertyChanged(nameof(FilerCommand));
            }
        }

        public ICommand AddChargeCommand
        {
            get { return _addChargeCommand; }
            set
            {
                _addChargeCommand = value;
                OnPropertyChanged(nameof(AddChargeCommand));
            }
        }

        public ReservierungHepler ReservierungHepler { get; private set; }

        /// <summary>
        /// Snapshot of positive-quantity stock batches taken in SetChargen, with lower-cased names.
        /// Cancel compares current quantities against it to decide whether to ask about unsaved
        /// changes.
        /// </summary>
        public List<MdeBelegPositionReferenzCh> SelectedChargenPos { get; set; } = new List<MdeBelegPositionReferenzCh>();
        /// <summary>
        /// Stock batches. Together with ChargeBestandsSoll, their quantities are summed for
        /// RestMenge and Progress.
        /// </summary>
        public List<ChargeBestandItemViewModel> ChargeBestands { get; set; } = new List<ChargeBestandItemViewModel>();
        public List<ChargeBestandItemViewModel> ChargeBestandsSoll { get; set; } = new List<ChargeBestandItemViewModel>();

        /// <summary>
        /// Full group set that Submit reads. ChargenBestandsGroupsShown is the filtered view bound
        /// to the list, so batches hidden by a filter still count when submitting.
        /// </summary>
        public ObservableRangeCollection<ChargeBestandGroup> ChargenBestandsGroups { get; set; } = new ObservableRangeCollection<ChargeBestandGroup>();
        public ObservableRangeCollection<ChargeBestandGroup> ChargenBestandsGroupsShown { get; set; } = new ObservableRangeCollection<ChargeBestandGroup>();

        public string ChargeFilter
        {
            get { return _chargeFilter; }
            set
            {
                _chargeFilter = value;
                OnPropertyChanged(nameof(ChargeFilter));
            }
        }

        bool _showNewCharge = false;
        /// <summary>
        /// AddNewCarge inserts new batches at the front. AddCharge uses this list when exactly one
        /// existing batch is shown.
        /// </summary>
        public ObservableRangeCollection<ChargeBestandItemViewModel> ChargeBestandsShow { get; set; } = new ObservableRangeCollection<ChargeBestandItemViewModel>();
        public bool ShowNewCharge
        {
            get { return _showNewCharge; }
            set
            {
                _showNewCharge = value;
                OnPropertyChanged(nameof(ShowNewCharge));
            }
        }

        /// <summary>
        /// Token source of the most recent filter request. Each new request swaps in its own and
        /// cancels the previous one.
        /// </summary>
        CancellationTokenSource throttleCts = new CancellationTokenSource();

        /// <summary>
        /// Green (Success) once nothing remains or submitting with a remainder is allowed,
        /// otherwise Gray. The setter ignores the value and only raises the change, so assigning
        /// anything refreshes the binding, as with RestColor, RestMengeVisible and Progress.
        /// </summary>
        public Color SubmitColor
        {
            get { return (RestMenge == 0 || TrotzRestMengeSubmitAllowed) ? (Color)Application.Current.Resources["Success"] : (Color)Application.Current.Resources["Gray"]; }
            set { OnPropertyChanged(nameof(SubmitColor)); }
        }

        /// <summary>
        /// A remainder of zero shows Success, a negative remainder (more booked than the target)
        /// shows Error, and a positive one shows SuccessLight.
        /// </summary>
        public Color RestColor
        {
            get
            {
                if (RestMenge == 0) return (Color)Application.Current.Resources["Success"];
                else
                {
                    if (RestMenge < 0) return (Color)Application.Current.Resources["Error"];
                    else return (Color)Application.Current.Resources["SuccessLight"];
                }
            }
            set { OnPropertyChanged(nameof(RestColor)); }
        }

        public bool RestMengeVisible
        {
            // Hidden only for colli capture on a position that has no SollBelegPosition.
            get { return !ColliHelper.IsColliErfassung(_mdeBuilder, _mdePos) || _mdePos.SollBelegPosition != null; }
            set { OnPropertyChanged(nameof(RestMengeVisible)); }
        }

        public decimal Progress
        {
            get
            {
                // Share of the target already booked. For example, target 10 with stock items 4
                // and soll items 2 gives 0.6. A target of 0 returns 0 to avoid dividing by zero.
                return SollMenge == 0 ? 0 : (ChargeBestands.Sum(c => c.Menge.GetValueOrDefault()) + ChargeBestandsSoll.Sum(c => c.Menge.GetValueOrDefault())) / SollMenge;
            }
            set { OnPropertyChanged(nameof(Progress)); }
        }

        /// <summary>
        /// Right-hand mode also applies when there is no user or Handmodus is null, because both
        /// fall back to 0. Left-hand mode needs the value 1.
        /// </summary>
        public bool MdeUserHandModeRight { get => (SettingsService.MdeUser?.Handmodus).GetValueOrDefault() == 0; }
        public bool MdeUserHandModeLeft { get => SettingsService.MdeUser?.Handmodus.GetValueOrDefault() == 1; }


        public ArtikelItem ArtikelItem { get; }
        public MengenCalculator MengenCalculator { get; set; }
        public ArtikelVariantenItem ArtikelVariantItem { get; }
        public int PlatzId { get; }

        /// <summary>
        /// Column captions add the article's base unit, for example "Menge (kg)".
        /// </summary>
        public string MengeBezeichnung { get => $"{AppResources.CaptionMenge} ({ArtikelItem.Basismengeneinheit})"; }
        public string BestandBezeichnung { get => $"{AppResources.CaptionBestand} ({ArtikelItem.Basismengeneinheit})"; }

        public decimal SollMenge
        {
            get { return _sollMenge; }
            set
            {
                _sollMenge = value;
                OnPropertyChanged(nameof(SollMenge));
            }
        }

        public decimal RestMenge
        {
            get
            {
                // Target minus both item sums, normalised by the calculator as a stock quantity.
                // Target 10, stock 7 and soll 3 give 0, which enables Submit. Without a calculator
                // the result is 0.
                var restMenge = SollMenge - ChargeBestands.Sum(c => c.Menge.GetValueOrDefault()) - ChargeBestandsSoll.Sum(c => c.Menge.GetValueOrDefault());
                return MengenCalculator == null ? 0 : MengenCalculator.GetMengeBasis(restMenge, ArtikelMengenart.Lagermenge, false);
            }
            // The value is ignored. Assigning anything raises RestMenge and every property derived
            // from it.
            set
            {
                OnPropertyChanged(nameof(RestMenge));
                OnPropertyChanged(nameof(Progress));
                OnPropertyChanged(nameof(SubmitColor));
                OnPropertyChanged(nameof(RestColor));
            }
        }

        public string UserInput { get; set; }

        /// <summary>
        /// Lets Submit proceed and show green even while RestMenge is not zero.
        /// </summary>
        public bool TrotzRestMengeSubmitAllowed { get; set; }

        /// <summary>
        /// Sets up nothing: commands, builder, position and ResultRef stay null.
        /// </summary>
        public ChargeBestandViewModel() { }

        public ChargeBestandViewModel(Xamarin.Forms.INavigation navigation, ArtikelItem artikel, ArtikelVariantenItem variant, int platzId,
            decimal sollMenge, MdeBelegBuilderBase mdeBuilder, MdeBelegPosition mdePos, ReservierungHepler reservierungHelper, string userInput = null)
        {
            Navigation = navigation;
            _mdeBuilder = mdeBuilder;
            _mdePos = mdePos;
            ArtikelItem = artikel;
            ArtikelVariantItem = variant;
            MengenCalculator = new MengenCalculator(ArtikelItem);
            PlatzId = platzId;
            UserInput = userInput;

            Title = AppResources.CaptionChargen;
            // Joins only the non-blank parts, so an article without a description shows just its
            // number.
            Subtitle = string.Join(AppResources.TrennzeichenPunkt, (new List<string>() { artikel.Artikelnummer, artikel.Bezeichnung1 }).Where(a => !string.IsNullOrWhiteSpace(a)).ToArray());

            SollMenge = sollMenge;

            SubmitCommand = new AsyncCommand(Submit);
            FilerCommand = new Command(ProcessFilterChargen);
            AddChargeCommand = new AsyncCommand(AddCharge);

            ReservierungHepler = reservierungHelper;

            // Starts from the position's first reference, re-parented to this position. Without
            // references, a new empty reference is created.
            if (mdePos.Referenzen.Any())
            {
                ResultRef = mdePos.Referenzen[0].Clone();
                ResultRef.Parent = mdePos;
            }

            if (ResultRef == null) ResultRef = new MdeBelegPositionReferenz() { Parent = mdePos };
        }

        /// <summary>
        /// Debounce: every call cancels the previous call's token source and waits 300 ms. When
        /// characters arrive faster than that, only the last call goes on to filter.
        /// </summary>
        private async void ProcessFilterChargen()
        {
            var cts = new CancellationTokenSource();
            Interlocked.Exchange(ref throttleCts, cts).Cancel();

            await Task.Delay(TimeSpan.FromMilliseconds(300));

            // This reads the local copy, so it sees whether a later call replaced and cancelled
            // this call's token source.
            if (cts.IsCancellationRequested) return;

            FilterChargen();
        }

        private async void FilterChargen()
        {
            // The builder's event can rewrite the input. A non-blank Charge in the response, for
            // example one taken from a scanned code, replaces the filter text.
            var response = await _mdeBuilder.ProcessUserInputEvent(BelegartenUserInputEvents.UserInputChargeFilter, ChargeFilter, _mdePos);

            if (response != null && !string.IsNullOrWhiteSpace(response.Charge) && !string.IsNullOrEmpty(response.Charge))
                ChargeFilter = response.Charge;

            // Shown groups are rebuilt from scratch. With a filter, each group is copied with only
            // the batches whose name contains the filter text, ignoring case. A group stays in the
            // list even when nothing in it matches.
            ChargenBestandsGroupsShown.Clear();

            if (!string.IsNullOrWhiteSpace(ChargeFilter))
            {
                foreach (var group in ChargenBestandsGroups)
                {
                    var g = new ChargeBestandGroup(group.Key, group.Caption);
                    g.AddRange(group.Where(c => c.Charge.Charge.ToLower().Contains(ChargeFilter.ToLower())));
                    ChargenBestandsGroupsShown.Add(g);
                }
            }
            else
            {
                // Without a filter the original group instances are shown unchanged.
                ChargenBestandsGroupsShown.AddRange(ChargenBestandsGroups);
            }
        }

        private async Task Submit()
        {
            try
            {
                // With a remainder and no override, nothing happens. The page stays open and no
                // result is set.
                if (RestMenge != 0 && !TrotzRestMengeSubmitAllowed) return;
                ResultRef.Chargen = new List<MdeBelegPositionReferenzCh>();

                // Only batches with a quantity above zero become result entries. Colli and
                // analysis data travel with each batch.
                foreach (var group in ChargenBestandsGroups)
                {
                    foreach (var c in group.Where(a => a.Menge.GetValueOrDefault() > 0))
                    {
                        ResultRef.Chargen.Add(new MdeBelegPositionReferenzCh()
                        {
                            Charge = c.Charge.Charge,
                            Menge = c.Menge,
                            Verfallsdatum = c.Charge.Verfallsdatum,
                            ChargeExtern = c.Charge.ChargeExtern,
                            Collies = c.Collies,
                            Analysen = c.Analysen,
                        });
                    }
                }

                // Base quantity of the result is the sum of all batch quantities, for example 3 +
                // 2 gives 5.
                ResultRef.MengeBasis = ResultRef.Chargen.Sum(a => a.Menge);

                // With collies, a weight unit takes the sum of colli weights and any other unit
                // takes the number of collies. Otherwise the base quantity is converted back into
                // the position's quantity type.
                if (ResultRef.Collies.Any())
                {
                    var me = MengeneinheitenData.Get(SettingsService.LocalConnection, null, ResultRef.Parent.Mengeneinheit);
                    ResultRef.Menge = me.IstGewichtseinheit ? ResultRef.Collies.Sum(a => a.Menge) : ResultRef.Collies.Count;
                }
                else
                {
                    ResultRef.Menge = ResultRef.Parent.MengenCalculator.GetMenge(ResultRef.MengeBasis.GetValueOrDefault(), ResultRef.Parent.MengeArt.GetValueOrDefault(), false);
                }

                // The parent position gets the new quantities before the duplicate-submit guard,
                // so a repeated submit writes the same values again.
                ResultRef.Parent.MengeBasis = ResultRef.MengeBasis;
                ResultRef.Parent.Menge = ResultRef.Menge;

                // The page is popped before the result is set, so the caller continues on the
                // previous page. A second submit while the page is popping is ignored.
                if (_submitted) return;
                _submitted = true;
                await Navigation.PopAsync();

                _taskCompletionSource.SetResult(ResultRef);
            }
            catch (Exception ex)
            {
                // On an exception only the message is shown, and the result stays unset.
                ShowError(ex.Message);
            }
        }

        /// <summary>
        /// Cancel completes the result with null, as for "no change". When stock quantities differ
        /// from the SetChargen snapshot, it first asks for confirmation. If the user declines, the
        /// result stays pending. It returns true in both cases.
        /// </summary>
        public virtual async Task<bool> Cancel()
        {
            List<MdeBelegPositionReferenzCh> chargenDummy = null;
            // Only stock batches are compared. Soll batches are not part of the change check.
            var selectedChargen = ChargeBestands.Where(c => c.Menge > 0).Select(c => new MdeBelegPositionReferenzCh() { Charge = c.Charge.Charge.ToLower(), Menge = c.Menge.GetValueOrDefault() }).ToList();

            if (!selectedChargen.Any() && !SelectedChargenPos.Any())
            {
                _taskCompletionSource.SetResult(chargenDummy);
                return true;
            }

            // Symmetric difference by name and quantity. A snapshot {a:5} against current {a:3}
            // yields entries from both sides, so the dialog appears. Equal sets yield nothing and
            // no dialog.
            var chargen = selectedChargen.Where(_ => !SelectedChargenPos.Exists(c => c.Charge.ToLower() == _.Charge && c.Menge == _.Menge)).ToList();
            chargen.AddRange(SelectedChargenPos.Where(_ => !selectedChargen.Exists(c => c.Charge == _.Charge && c.Menge == _.Menge)));

            var cancel = false;
            // cancel becomes true when the user does not confirm continuing without saving.
            if (chargen.Any()) cancel = !await new DialogService().ShowConfirmationDialogAsync($"{AppResources.CaptionChangesNotSaved}\n{AppResources.ConfirmationContinue}");
            if (!cancel) _taskCompletionSource.SetResult(chargenDummy);
            return true;
        }

        public void SetChargen(List<ChargeBestandItem> chargen, List<ChargeBestandItem> chargenSoll)
        {
            try
            {
                // Culture copy without group separators, so 1234.5 with two decimals shows
                // "1234.50" rather than "1,234.50" in en-US.
                var ci = (System.Globalization.CultureInfo)System.Globalization.CultureInfo.CurrentCulture.Clone();
                ci.NumberFormat.NumberGroupSeparator = "";

                var chargenBestand = AppResources.CaptionChargen;
                // The soll group is created only when soll batches exist, and it comes first. In
                // that case the stock group's caption switches to the "further batches" text.
                if (chargenSoll != null && chargenSoll.Any())
                {
                    var g = new ChargeBestandGroup("soll", AppResources.CaptionSollChargen ?? "");

                    ChargeBestandsSoll.Clear();
                    ChargeBestandsSoll.AddRange(chargenSoll.Select(c => new ChargeBestandItemViewModel(this, _mdeBuilder, _mdePos, Navigation)
                    {
                        Charge = c,
                        Menge = c.Menge,
                        MengeShown = c.Menge?.ToString($"N{ArtikelItem.DezimalstellenBasis}", ci),
                        Verfallsdatum = c.Verfallsdatum,
                        ShowListItem = true,
                        ShowDetailItem = false
                    }));

                    if (ChargeBestandsSoll.Any()) chargenBestand = AppResources.CaptionSollChargenWeitere;

                    g.AddRange(ChargeBestandsSoll);
                    ChargenBestandsGroups.Add(g);
                    ChargenBestandsGroupsShown.Add(g);
                }

                var gg = new ChargeBestandGroup("bestand", chargenBestand ?? "");

                // Stock items go into ChargeBestands and the "bestand" group. Both groups are
                // added to the full and the shown collections, so the list starts unfiltered.
                ChargeBestands.AddRange(chargen.Select(c => new ChargeBestandItemViewModel(this, _mdeBuilder, _mdePos, Navigation)
                {
                    Charge = c,
                    Menge = c.Menge,
                    MengeShown = c.Menge?.ToString($"N{ArtikelItem.DezimalstellenBasis}", ci),
                    Verfallsdatum = c.Verfallsdatum,
                    ShowListItem = true,
                    ShowDetailItem = false
                }));

                gg.AddRange(ChargeBestands);
                // Snapshot that Cancel uses. Names are lower-cased here to match the comparison
                // there.
                SelectedChargenPos = chargen.Where(c => c.Menge > 0).Select(c => new MdeBelegPositionReferenzCh() { Charge = c.Charge.ToLower(), Menge = c.Menge.GetValueOrDefault(), Verfallsdatum = c.Verfallsdatum }).ToList();

                ChargenBestandsGroups.Add(gg);
                ChargenBestandsGroupsShown.Add(gg);
            }
            catch (Exception ex)
            {
                ShowError(ex.Message);
            }
        }

        /// <summary>
        /// Matches by batch name, ignoring case. A new entry whose name equals
        /// AppResources.Automatisch never matches and is always inserted. Otherwise an existing
        /// batch only takes the new quantity.
        /// </summary>
        public void AddNewCarge(ChargeBestandItemViewModel charge)
        {
            try
            {
                var c = ChargeBestands.Find(a => a.Charge.Charge.ToLower() == charge?.Charge.Charge.ToLower() && charge.Charge?.Charge != AppResources.Automatisch);
                if (c == null)
                {
                    // Inserting at index 0 in the list, the shown list and the "bestand" group
                    // puts the new batch on top. The soll group is never changed here.
                    ChargeBestands.Insert(0, charge);
                    ChargeBestandsShow.Insert(0, charge);
                    var g = ChargenBestandsGroups?.FirstOrDefault(a => a.Key == "bestand");
                    g?.Insert(0, charge);
                }
                else c.Menge = charge.Menge;
                // Raised by hand because RestMenge and the colours are computed, not stored.
                OnPropertyChanged(nameof(RestMenge));
                OnPropertyChanged(nameof(SubmitColor));
                OnPropertyChanged(nameof(RestColor));
            }
            catch (Exception ex)
            {
                ShowError(ex.Message);
            }
        }

        private async Task AddCharge()
        {
            try
            {
                var ci = (System.Globalization.CultureInfo)System.Globalization.CultureInfo.CurrentCulture.Clone();
                ci.NumberFormat.NumberGroupSeparator = "";
                var chargeNummer = ChargeFilter;
                decimal? menge = null;
                DateTime? mhd = null;

                // The filter text is parsed as a batch barcode using the document type's code
                // page. A barcode batch number replaces the filter, and a barcode quantity becomes
                // the default quantity. For weight base units, a barcode weight overrides that
                // quantity: weight 2.5 with factor 1000 gives 2500. The best-before date is kept
                // for the new-batch form.
                if (!string.IsNullOrWhiteSpace(chargeNummer))
                {
                    // Chargen-Barcode parsen
                    var res = BarCodeParser.Parse(chargeNummer, _mdeBuilder.MdeBelegart.GetProperty<string>((short)eBelegartProperties.CodePageCharge));
                    if (res.ContainsKey("Chargenummer")) ChargeFilter = res["Chargenummer"];
                    var me = MengeneinheitenData.Get(SettingsService.LocalConnection, null, _mdePos.MengeBasiseinheit);
                    var mengeBarcode = res.GetMenge;
                    if (mengeBarcode.HasValue) menge = mengeBarcode;
                    var gewichtBarcode = res.GetGewicht;
                    if (me.IstGewichtseinheit && gewichtBarcode.HasValue)
                    {
                        var weight = gewichtBarcode;
                        menge = weight * me.Umrechungsfaktor;
                    }
                    mhd = res.ChargeMHD;
                }

                //bestehende Charge mit eingegebener Chargennr. suchen
                var ch = ChargeBestandsSoll.Find(c => c.Charge.Charge.ToLower() == ChargeFilter?.ToLower()) ?? ChargeBestands.Find(c => c.Charge.Charge.ToLower() == ChargeFilter?.ToLower());

                // Without a name match, if exactly one existing (non-new) batch is shown, the
                // first shown entry is taken.
                if (ch == null && ChargeBestandsShow.Count(a => !a.Charge.NewItem) == 1) ch = ChargeBestandsShow[0];

                if (ch != null)
                {
                    // A known batch is only switched to its detail view and no new batch is
                    // created.
                    ch.SwithViewCommand?.Execute(null);
                    return;
                }

                // Looks the batch up through ChargenService. A found batch is added with zero
                // stock and zero quantity, removed from the shown list, and the filter and input
                // are cleared before its detail view opens.
                var charge = await new ChargenService(Navigation).Get(0, _mdePos.Artikelnummer, _mdePos.AuspraegungID, ChargeFilter);

                if (charge != null)
                {
                    ch = new ChargeBestandItemViewModel(this, _mdeBuilder, _mdePos, Navigation)
                    {
                        Charge = new ChargeBestandItem()
                        {
                            Charge = charge.Charge,
                            Bestand = 0,
                            Freigabestatus = charge.Freigabestatus,
                            Verfallsdatum = charge.Verfallsdatum,
                            NewItem = false
                        },
                        Menge = 0,
                        MengeShown = 0m.ToString($"N{ArtikelItem.DezimalstellenBasis}", ci),
                        Verfallsdatum = charge.Verfallsdatum,
                        ShowListItem = true,
                        ShowDetailItem = false,
                    };

                    AddNewCarge(ch);

                    ChargeBestandsShow.Remove(ch);
                    ChargeFilter = null;
                    UserInput = null;
                    ch.SwithViewCommand?.Execute(null);
                    return;
                }

                // Online, new batches can only be created when ShowNewCharge is set. Offline the
                // new-batch form is always reachable.
                if (SettingsService.Online && !ShowNewCharge) return;

                // Numbers of existing automatic batches: "<" plus the Automatisch text, "#" and
                // ">" are stripped, so "<Automatisch#3>" yields 3 and anything non-numeric yields
                // 0. The next counter is max + 1, or 1 when there are none.
                var autoChargen = ChargeBestands.Where(a => a.Charge.Charge.StartsWith("<" + AppResources.Automatisch)).Select(a =>
                {
                    var c = 0;
                    return int.TryParse(a.Charge.Charge.Replace("<" + AppResources.Automatisch, "").Replace(">", "").Replace("#", ""), out c) ? c : 0;
                });

                var autoCounter = autoChargen.Any() ? autoChargen.Max() + 1 : 1;

                var subTitle = string.Join(AppResources.TrennzeichenPunkt, (new List<string>() { ArtikelItem.Artikelnummer, ArtikelItem.Bezeichnung1 }).Where(a => !string.IsNullOrWhiteSpace(a)).ToArray());

                var vorschlagCharge = GetVorschlagCharge();

                var request = _mdeBuilder._belegartenEventsService.GetRequest(_mdeBuilder, _mdePos);
                request.EventName = $"{BelegartenUserInputEvents.BeforeOpenChargeNewForm}";
                request.Charge = vorschlagCharge.Charge;
                request.ChargeExtern = vorschlagCharge.ChargeExtern;
                request.Verfallsdatum = vorschlagCharge.Verfallsdatum;

                // The init event can override the suggested batch, external batch and expiry date,
                // but only with non-blank values.
                var response = await _mdeBuilder.ProcessInitFieldEvent(request);

                if (response != null)
                {
                    if (!string.IsNullOrWhiteSpace(response.Charge)) vorschlagCharge.Charge = response.Charge;
                    if (!string.IsNullOrWhiteSpace(response.ChargeExtern)) vorschlagCharge.ChargeExtern = response.ChargeExtern;
                    if (response.Verfallsdatum.HasValue) vorschlagCharge.Verfallsdatum = response.Verfallsdatum;
                }

                // The default quantity is the barcode quantity or, failing that, the current
                // remainder. The barcode date fills the expiry only when the suggestion has none.
                if (menge == null) menge = RestMenge;
                if (mhd.HasValue && !vorschlagCharge.Verfallsdatum.HasValue) vorschlagCharge.Verfallsdatum = mhd;

                var chVm = new ChargeNewViewModel(Navigation, _mdeBuilder, _mdePos, this, autoCounter, vorschlagCharge)
                {
                    Title = AppResources.CaptionChargeErfassenNeu,
                    Subtitle = subTitle,
                    Menge = menge,
                    MengeShown = menge?.ToString($"N{ArtikelItem.DezimalstellenBasis}", ci)
                };

                // The push returns as soon as the page is shown. ClosedTask is what waits for the
                // form to close.
                await Navigation.PushAsync(new NewChargePage(chVm));

                // Warte auf schließen der Seite, und danach .. 
                await chVm.ClosedTask;

                // Only in colli capture is the batch just entered reopened in its detail view,
                // found by number in the soll list first and then in stock.
                if (!ColliHelper.IsColliErfassung(_mdeBuilder, _mdePos)) return;

                if (!string.IsNullOrWhiteSpace(chVm.Chargenummer))
                {
                    ch = ChargeBestandsSoll.Find(c => c.Charge.Charge.ToLower() == chVm.Chargenummer.ToLower()) ?? ChargeBestands.Find(c => c.Charge.Charge.ToLower() == chVm.Chargenummer.ToLower());
                    ch?.SwithViewCommand?.Execute(null);
                }
            }
            catch (Exception ex)
            {
                ShowError(ex.Message);
            }
        }

        /// <summary>
        /// Builds the prefill for a new batch. The filter text is used as the batch name when
        /// present. Depending on two document-type settings, values come from the last batch of the
        /// same article and variant, or from the last entry overall. Math.Abs makes negative
        /// setting values act like positive ones.
        /// </summary>
        private ChargeBestandItem GetVorschlagCharge()
        {
            var vorschlagCharge = new ChargeBestandItem() { NewItem = true };

            var cPos = (VorschlagValuesLastPositionMode)Math.Abs(_mdeBuilder.MdeBelegart.GetProperty<short>((short)eBelegartProperties.VorschlagValuesLastPositionMode));
            var chExternPos = (VorschlagValuesLastPositionMode)Math.Abs(_mdeBuilder.MdeBelegart.GetProperty<short>((short)eBelegartProperties.VorschlagValuesExternLastPositionMode));
            if (!string.IsNullOrWhiteSpace(ChargeFilter)) vorschlagCharge.Charge = ChargeFilter;

            // With both settings off, only the filter text is suggested.
            if (cPos == VorschlagValuesLastPositionMode.None && chExternPos == VorschlagValuesLastPositionMode.None) return vorschlagCharge;

            // Stack key is "article:variant" in lower case, for example "a100:5".
            var key = $"{ArtikelItem.Artikelnummer}:{ArtikelVariantItem.AuspraegungID}".ToLower();

            var posCh = _mdeBuilder.ChargenStack.Keys.Any(a => a == key) ? _mdeBuilder.ChargenStack[key].LastOrDefault() : null;
            // Last batch of the stack's last entry in enumeration order, whatever its article.
            var toCh = _mdeBuilder.ChargenStack.Any() ? _mdeBuilder.ChargenStack.LastOrDefault().Value.LastOrDefault() : null;

            // Neither source exists, so the suggestion keeps only the filter text.
            if (posCh == null && toCh == null) return vorschlagCharge;

            // Batch name, external batch and expiry are taken only when the filter is blank, so
            // typed text always wins.
            switch (cPos)
            {
                case VorschlagValuesLastPositionMode.LastPosition:
                    {
                        if (posCh != null)
                        {
                            if (string.IsNullOrWhiteSpace(ChargeFilter))
                            {
                                vorschlagCharge = new ChargeBestandItem()
                                {
                                    Charge = posCh.Charge,
                                    ChargeExtern = posCh.ChargeExtern,
                                    Verfallsdatum = posCh.Verfallsdatum,
                                    NewItem = true
                                };
                            }
                        }
                    }
                    break;
                case VorschlagValuesLastPositionMode.LastBeleg:
                    {
                        if (toCh != null)
                        {
                            if (string.IsNullOrWhiteSpace(ChargeFilter))
                            {
                                vorschlagCharge = new ChargeBestandItem()
                                {
                                    Charge = toCh.Charge,
                                    ChargeExtern = toCh.ChargeExtern,
                                    Verfallsdatum = toCh.Verfallsdatum,
                                    NewItem = true
                                };
                            }
                        }
                        break;
                    }
            }

            // The external batch is applied separately and even when a filter is set, so it can
            // override the one copied above.
            switch (chExternPos)
            {
                case VorschlagValuesLastPositionMode.LastPosition:
                    {
                        if (posCh != null) vorschlagCharge.ChargeExtern = posCh.ChargeExtern;
                    }
                    break;
                case VorschlagValuesLastPositionMode.LastBeleg:
                    {
                        if (toCh != null) vorschlagCharge.ChargeExtern = toCh.ChargeExtern;
                        break;
                    }
            }

            return vorschlagCharge;
        }

    }

}
