/*
 * Lets the user collect a batch of order entries for one work step. It keeps two lists of item
 * view models: StammdatenFaBelege holds every entry that can be picked, and ErfasstFaBelege holds
 * the entries picked so far. Whichever list the current Mode names is copied into the bound
 * ListSource. Callers should fill the lists with SetStammFaBelege first and SetErfasstFas second,
 * because the second call marks matching master entries as selected. An entry is only picked after
 * the builder validates a SubmitArbeitsgang request for it, and SubmitCommand hands the picked
 * FaBelegZeitItem list to the inherited _taskCompletionSource.
 */
using belnetor.Mde.Next.Builders;
using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.Resources;
using belnetor.Mde.Next.Services;
using belnetor.Mde.Next.Views;
using MvvmHelpers;
using MvvmHelpers.Commands;
using MvvmHelpers.Interfaces;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using System.Windows.Input;
using Xamarin.CommunityToolkit.UI.Views.Options;
using Xamarin.Forms;

namespace belnetor.Mde.Next.ViewModels
{
    public class PpsZeitBatchSelectFaViewModel : MdeBaseViewModel
    {
        private ICommand _submitCommand;
        private IAsyncCommand<PpsZeitSelectFaMode> _setModeCommand;
        private PpsZeitSelectFaMode _mode;
        private string _filterString;
        private bool _listHeaderVisible;
        private bool _filterEntryVisible;
        /// <summary>
        /// Builder that creates the SubmitArbeitsgang requests and validates them before any entry
        /// is added.
        /// </summary>
        private readonly MdeBelegBuilderBase _mdeBuilder;
        /// <summary>
        /// Work step number, written into both Input and Arbeitsgangnummer of every validation
        /// request.
        /// </summary>
        private readonly string _arbeitsgang;
        /// <summary>
        /// Set once on the first submit that has entries, so the page is popped and the result
        /// completed only once.
        /// </summary>
        private bool _submitted;

        /// <summary>
        /// Invoked after every mode switch, including one that failed, so the view can put focus
        /// back on its entry field.
        /// </summary>
        public Action FocusRequest { get; set; }
        public ICommand SubmitCommand { get { return _submitCommand; } set { _submitCommand = value; OnPropertyChanged("SubmitCommand"); } }
        public ICommand ItemSelectedCommand { get; set; }
        public ICommand ItemDeleteCommand { get; set; }
        public ICommand FilterCommand { get; set; }
        public ICommand AddSeriennummerCommand { get; set; }
        public IAsyncCommand<PpsZeitSelectFaMode> SetModeCommand { get { return _setModeCommand; } set { _setModeCommand = value; OnPropertyChanged("SetModeCommand"); } }
        public List<PpsZeitBatchSelectFaItemViewModel> ErfasstFaBelege { get; set; } = new List<PpsZeitBatchSelectFaItemViewModel>();
        public List<PpsZeitBatchSelectFaItemViewModel> StammdatenFaBelege { get; set; } = new List<PpsZeitBatchSelectFaItemViewModel>();
        public PpsZeitSelectFaMode Mode
        {
            get { return _mode; }
            set
            {
                // Only the dependent visibility properties are notified here. Setting Mode by
                // itself does not reload ListSource; SetModeCommand does that.
                _mode = value; OnPropertyChanged("ListHeaderVisible");
                OnPropertyChanged("ShowErfasst");
                OnPropertyChanged("ShowStammdaten");
            }
        }

        public string FilterString
        {
            get { return _filterString; }
            set
            {
                _filterString = value; OnPropertyChanged("FilterString");
            }
        }

        public bool ListHeaderVisible
        {
            get { return _listHeaderVisible; }
            set
            {
                _listHeaderVisible = value;
                OnPropertyChanged("ListHeaderVisible");
            }
        }

        public bool FilterEntryVisible
        {
            get { return _filterEntryVisible; }
            set
            {
                _filterEntryVisible = value;
                OnPropertyChanged("FilterEntryVisible");
            }
        }

        public LayoutOptions MdeUserHandMode
        {
            // With no user, the comparison is null == 0, which is false, so the result is
            // StartAndExpand. A user with Handmodus null or 0 gets EndAndExpand, and any other
            // value gives StartAndExpand.
            get { return SettingsService.MdeUser?.Handmodus.GetValueOrDefault() == 0 ? LayoutOptions.EndAndExpand : LayoutOptions.StartAndExpand; }
        }
        /// <summary>
        /// Both visibility flags are computed from Mode, so their setters only raise change
        /// notifications. Any mode other than Erfasst counts as the master list.
        /// </summary>
        public bool ShowErfasst { get { return Mode == PpsZeitSelectFaMode.Erfasst; } set { OnPropertyChanged("ShowErfasst"); } }
        public bool ShowStammdaten { get { return Mode != PpsZeitSelectFaMode.Erfasst; } set { OnPropertyChanged("ShowStammdaten"); } }
        private PpsZeitBatchSelectFaItemViewModel _selectedObject;
        public PpsZeitBatchSelectFaItemViewModel SelectedObject { get => _selectedObject; set { _selectedObject = value; OnPropertyChanged("SelectedObject"); } }
        /// <summary>
        /// Green from the "Success" resource once at least one entry is picked, otherwise "Gray".
        /// The value is computed on each read, so the commands raise "SubmitColor" after every
        /// change to ErfasstFaBelege.
        /// </summary>
        public Color SubmitColor { get { return ErfasstFaBelege.Any() ? (Color)Application.Current.Resources["Success"] : (Color)Application.Current.Resources["Gray"]; } set { OnPropertyChanged("SubmitColor"); } }

        /// <summary>
        /// Holds a reference to whichever list the current mode shows, not a copy. After
        /// SetErfasstFas replaces the list, this still points at the old list until SetModeCommand
        /// runs again.
        /// </summary>
        public IEnumerable<PpsZeitBatchSelectFaItemViewModel> FaBelege2Show { get; set; }

        /// <summary>
        /// Each filter run swaps in a fresh source and cancels the previous one, so only the last
        /// input within 300 ms rebuilds the list.
        /// </summary>
        protected internal CancellationTokenSource throttleCts = new CancellationTokenSource();
        public MvvmHelpers.ObservableRangeCollection<PpsZeitBatchSelectFaItemViewModel> ListSource { get; set; } = new ObservableRangeCollection<PpsZeitBatchSelectFaItemViewModel>();

        public PpsZeitBatchSelectFaViewModel() : base()
        {

        }
        /// <summary>
        /// readonlyMode hides the list header and the filter entry. It is also captured by the
        /// commands, so every item they create gets ErfassungMode = !readonlyMode.
        /// </summary>
        public PpsZeitBatchSelectFaViewModel(INavigation navigation, MdeBelegBuilderBase mdeBuilder, string arbeitsgang, bool readonlyMode)
        {
            Navigation = navigation;
            _mdeBuilder = mdeBuilder;
            _arbeitsgang = arbeitsgang;
            ListHeaderVisible = !readonlyMode;
            FilterEntryVisible = !readonlyMode;
            // Switches the mode, clears the filter text and refills ListSource with the whole list
            // for that mode. Any mode other than Erfasst or Stammdaten leaves FaBelege2Show as it
            // was.
            SetModeCommand = new AsyncCommand<PpsZeitSelectFaMode>(mode =>
            {
                try
                {
                    Mode = mode;
                    switch (mode)
                    {
                        case PpsZeitSelectFaMode.Erfasst:
                            FaBelege2Show = ErfasstFaBelege;
                            break;
                        case PpsZeitSelectFaMode.Stammdaten:
                            FaBelege2Show = StammdatenFaBelege;
                            break;
                        default:
                            break;
                    }
                    FilterString = default;
                    ListSource.Clear();
                    ListSource.AddRange(FaBelege2Show, System.Collections.Specialized.NotifyCollectionChangedAction.Add);
                }
                catch (Exception ex)
                {
                    ShowError(ex.Message);
                }
                finally
                {
                    FocusRequest?.Invoke();
                }
                return Task.CompletedTask;
            });
            // Only acts in Stammdaten mode, where it toggles the picked state of SelectedObject.
            // If the entry is unselected, a validated request inserts a new item at the top of
            // ErfasstFaBelege that shares the same FaBeleg. If validation fails, the handler
            // returns before the toggle, so the entry stays unselected.
            ItemSelectedCommand = new AsyncCommand(async () =>
            {
                try
                {
                    if (Mode == PpsZeitSelectFaMode.Stammdaten)
                    {
                        //stammdaten auswahl
                        if (!SelectedObject.Selected)
                        {
                            var request = _mdeBuilder._belegartenEventsService.GetRequest(BelegartenSubmitEvents.SubmitArbeitsgang, _mdeBuilder);
                            request.Input = _arbeitsgang;
                            request.Arbeitsgangnummer = _arbeitsgang;
                            request.FaBelID = SelectedObject.FaBeleg.BelId;
                            var vali = await _mdeBuilder.ValidateEvent(request);
                            if (!vali) return;
                            ErfasstFaBelege.Insert(0, new PpsZeitBatchSelectFaItemViewModel()
                            {
                                FaBeleg = SelectedObject.FaBeleg,
                                DeleteItemCommand = ItemDeleteCommand,
                                ErfassungMode = !readonlyMode
                            });
                            request = null;
                        }
                        else
                        {
                            // Deselecting removes the picked item that has the same FaBelId. The
                            // removal is skipped if no such item exists, and the flag below is
                            // flipped either way.
                            var SelectedEnty = ErfasstFaBelege.Find(a => a.FaBelId == SelectedObject.FaBelId);
                            if (SelectedEnty != null) ErfasstFaBelege.Remove(SelectedEnty);
                        }
                        // Flipped only after the picked list has been updated, in both branches.
                        SelectedObject.Selected = !SelectedObject.Selected;
                        OnPropertyChanged("SubmitColor");
                    }
                }
                catch (Exception ex)
                {
                    ShowError(ex.Message);
                }
            });
            // Only acts in Erfasst mode with a selected item, and only after the user confirms in
            // the dialog. It clears the Selected flag on both the master entry and the picked
            // entry with that FaBelId, then removes the picked entry from ErfasstFaBelege and from
            // ListSource.
            ItemDeleteCommand = new AsyncCommand(async () =>
            {
                try
                {
                    if (Mode == PpsZeitSelectFaMode.Erfasst)
                    {
                        if (SelectedObject != null)
                        {
                            // The confirm button uses the "Error" colour with a white label, and
                            // the cancel button uses white with a "BlueDarkest" label and border.
                            ConfirmationPopUpPage confirmationPopUpPage = new ConfirmationPopUpPage(AppResources.ConfirmDeleteZeitFaBeleg)
                            {
                                YesColor = (Color)Application.Current.Resources["Error"],
                                YesTextColor = Color.White,
                                YesBorderColor = (Color)Application.Current.Resources["Error"],
                                YesCaption = AppResources.Delete,
                                YesIcon = "\ue872",
                                NoColor = Color.White,
                                NoTextColor = (Color)Application.Current.Resources["BlueDarkest"],
                                NoBorderColor = (Color)Application.Current.Resources["BlueDarkest"],
                                NoIcon = "\ue5c9",
                                NoCaption = AppResources.Cancel
                            };
                            var result = await new DialogService().ShowConfirmationDialogAsync(confirmationPopUpPage);

                            if (result)
                            {

                                // Clearing the master entry's flag lets ItemSelectedCommand treat
                                // the entry as unpicked again.
                                var stammdaten = StammdatenFaBelege.Find(a => a.FaBelId == SelectedObject.FaBelId);
                                if (stammdaten != null) stammdaten.Selected = false;
                                var erfasst = ErfasstFaBelege.Find(a => a.FaBelId == SelectedObject.FaBelId);
                                if (erfasst != null) erfasst.Selected = false;
                                ErfasstFaBelege.Remove(erfasst);
                                ListSource.Remove(erfasst);
                                OnPropertyChanged("SubmitColor");
                            }
                        }
                    }
                }
                catch (Exception ex)
                {
                    ShowError(ex.Message);
                }
            });
            // Filters the master list, and only in Stammdaten mode. Each call waits 300 ms before
            // filtering, and a newer call cancels the wait of the previous one.
            FilterCommand = new AsyncCommand(async () =>
            {
                try
                {
                    if (Mode == PpsZeitSelectFaMode.Stammdaten)
                    {
                        // Interlocked.Exchange returns the old source, which is cancelled. The
                        // delay below then waits on the new source's token.
                        Interlocked.Exchange(ref throttleCts, new CancellationTokenSource()).Cancel();
                        // OnlyOnRanToCompletion skips the continuation when the delay was
                        // cancelled. Awaiting that skipped continuation throws a cancellation
                        // exception, which the empty catch absorbs. The continuation runs on the
                        // captured synchronization context, so ListSource changes on the calling
                        // thread. For example, if "12" and then "123" are entered within 300 ms,
                        // only "123" is applied.
                        await Task.Delay(TimeSpan.FromMilliseconds(300), throttleCts.Token).ContinueWith(task =>
                        {
                            ListSource.Clear();
                            // Matching is case-insensitive on order id, article number and match
                            // code; a null FilterString, Artikelnummer or Matchcode is treated as
                            // empty text.
                            string filter = (FilterString ?? string.Empty).ToUpper();
                            // Both sides are upper-cased before Contains. A filter of "12" matches
                            // FaBelId 4123 or the article number "ab12", and an empty filter
                            // matches every entry.
                            List<PpsZeitBatchSelectFaItemViewModel> test = StammdatenFaBelege.Where(a => (a.FaBelId.ToString().ToUpper().Contains(filter)) ||
                            ((a.Artikelnummer ?? string.Empty).ToUpper().Contains(filter)) ||
                            ((a.Matchcode ?? string.Empty).ToUpper().Contains(filter))).ToList();
                            // When nothing matches, ListSource stays empty after the Clear above.
                            if (test.Any()) ListSource.AddRange(test, System.Collections.Specialized.NotifyCollectionChangedAction.Add);
                        }, CancellationToken.None, TaskContinuationOptions.OnlyOnRanToCompletion, TaskScheduler.FromCurrentSynchronizationContext());
                    }
                }
                catch
                {
                }
            });
            // Does nothing while no entry is picked.
            SubmitCommand = new AsyncCommand(async () =>
            {
                try
                {
                    if (ErfasstFaBelege.Any())
                    {
                        var faBelege = new List<FaBelegZeitItem>();
                        // Copies out the FaBeleg of each picked item in list order. New picks are
                        // inserted at index 0, so the newest pick comes first.
                        faBelege.AddRange(ErfasstFaBelege.Select(a => a.FaBeleg));
                        // The page is popped before the result is set, so the awaiting caller
                        // resumes with this screen already gone; a second submit is ignored.
                        if (_submitted) return;
                        _submitted = true;
                        await Navigation.PopAsync();
                        _taskCompletionSource.SetResult(faBelege);
                        faBelege = null;
                    }
                }
                catch (Exception ex)
                {
                    ShowError(ex.Message);
                }
            });
            // Picks an entry by the id typed into the filter, in Stammdaten mode only. The text is
            // trimmed and parsed as an int, so " 4711 " becomes 4711. Input that is not numeric,
            // an id that is already picked, and an id missing from the master list are all
            // ignored.
            AddSeriennummerCommand = new AsyncCommand(async () =>
            {
                try
                {
                    if (Mode == PpsZeitSelectFaMode.Stammdaten && !String.IsNullOrWhiteSpace(FilterString))
                    {
                        if (int.TryParse(FilterString.Trim(), out int fabelId))
                        {
                            if (!ErfasstFaBelege.Exists(a => a.FaBelId == fabelId))
                            {
                                var fa = StammdatenFaBelege.Find(a => a.FaBelId == fabelId);
                                if (fa != default)
                                {
                                    var request = _mdeBuilder._belegartenEventsService.GetRequest(BelegartenSubmitEvents.SubmitArbeitsgang, _mdeBuilder);
                                    request.Input = _arbeitsgang;
                                    request.Arbeitsgangnummer = _arbeitsgang;
                                    request.FaBelID = fa.FaBeleg.BelId;
                                    // The same SubmitArbeitsgang validation as in
                                    // ItemSelectedCommand decides whether the entry may be added.
                                    var vali = await _mdeBuilder.ValidateEvent(request);
                                    if (vali)
                                    {
                                        var erfasst = new PpsZeitBatchSelectFaItemViewModel()
                                        {
                                            FaBeleg = fa.FaBeleg,
                                            DeleteItemCommand = ItemDeleteCommand,
                                            ErfassungMode = !readonlyMode
                                        };
                                        ErfasstFaBelege.Insert(0, erfasst);
                                        // ListSource only takes the item when it shows the
                                        // Erfasst list, at the same position so both stay in
                                        // step.
                                        if (Mode == PpsZeitSelectFaMode.Erfasst) ListSource.Insert(0, erfasst);
                                        var selected = StammdatenFaBelege.Find(a => a.FaBeleg.BelId == fa.FaBelId);
                                        if (selected != null) selected.Selected = true;
                                        OnPropertyChanged("SubmitColor");
                                    }
                                    // Cleared whenever the typed id was found, whether validation
                                    // passed or not. Input that did not match stays in the box so
                                    // it can be corrected.
                                    FilterString = null;
                                }
                            }
                        }
                    }
                }
                catch (Exception ex)
                {
                    ShowError(ex.Message);
                }
            });
        }

        /// <summary>
        /// Replaces the picked list with new items in Erfasst mode that carry ItemDeleteCommand,
        /// and marks each master entry with a matching id as selected. The master list must
        /// therefore be loaded first. With the parameterless constructor, ItemDeleteCommand is
        /// still null here.
        /// </summary>
        public void SetErfasstFas(IEnumerable<FaBelegZeitItem> faBelege, bool readOnlyMode)
        {
            ErfasstFaBelege = new List<PpsZeitBatchSelectFaItemViewModel>();
            foreach (var fb in faBelege)
            {
                ErfasstFaBelege.Add(new PpsZeitBatchSelectFaItemViewModel() { FaBeleg = fb, Mode = PpsZeitSelectFaMode.Erfasst, ErfassungMode = !readOnlyMode, DeleteItemCommand = ItemDeleteCommand });
                var selected = StammdatenFaBelege.Find(a => a.FaBelId == fb.BelId);
                if (selected != null) selected.Selected = true;
            }
        }

        /// <summary>
        /// Replaces the master list with items in Stammdaten mode that have no delete command.
        /// Calling this after SetErfasstFas loses the selection marks that SetErfasstFas set on the
        /// old list.
        /// </summary>
        public void SetStammFaBelege(IEnumerable<FaBelegZeitItem> faBelege, bool readOnlyMode)
        {
            StammdatenFaBelege = new List<PpsZeitBatchSelectFaItemViewModel>();
            foreach (var fb in faBelege)
                StammdatenFaBelege.Add(new PpsZeitBatchSelectFaItemViewModel() { FaBeleg = fb, Mode = PpsZeitSelectFaMode.Stammdaten, ErfassungMode = !readOnlyMode });
        }
    }
}
