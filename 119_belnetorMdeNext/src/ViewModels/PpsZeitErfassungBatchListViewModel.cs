/*
 * Backs a list of time-booking batches split by whether each batch is new or already started, with
 * a text filter over the visible rows. The caller hands in the full item list through
 * SetRueckmeldungenBatchItems, and SetModeCommand then narrows it into _filteredList by the IsNew
 * flag and refills ListSource. Filter input goes through ProcessFilterFaBelege, which debounces
 * calls so that only the last one within 300 ms refills ListSource. Each item view model points
 * back to its list so that a tap or a single filter hit sets ItemSelected and runs the list's
 * SelectCommand.
 */
using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.Resources;
using MvvmHelpers.Commands;
using MvvmHelpers.Interfaces;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;

namespace belnetor.Mde.Next.ViewModels
{
    /// <summary>
    /// Start and End are aliases with the same values as New and Started, so a switch on Start
    /// takes the New case and one on End takes the Started case.
    /// </summary>
    public enum ZeitRuckmeldungBatchMode
    {
        New,
        Started,
        // names the builder uses: a new batch is started, a started one is ended
        Start = New,
        End = Started
    }


    public class PpsZeitErfassungBatchListViewModel : MdeBaseViewModel
    {
        public IAsyncCommand SelectCommand { get; set; }
        public IAsyncCommand<ZeitRuckmeldungBatchMode> SetModeCommand { get; set; }
        public IAsyncCommand SubmitBatchInputCommand { get; set; }
        public IAsyncCommand SwitchMitarbeiterCommand { get; set; }
        public IAsyncCommand SubmitArbeitsgangFilterCommand { get; set; }
        public IAsyncCommand FilterCommand { get; set; }
        public ZeitRmMode FaRequestMode { get; set; }

        private ZeitRuckmeldungBatchMode _mode;

        /// <summary>
        /// Setting the mode raises change notifications for the properties computed from it, so
        /// bound visibility flags update without their own backing fields.
        /// </summary>
        public ZeitRuckmeldungBatchMode Mode 
        {
            get => _mode;
            set
            {
                _mode = value;
                OnPropertyChanged(nameof(ListHeaderVisible));
                OnPropertyChanged(nameof(ShowStarted));
                OnPropertyChanged(nameof(ShowNotStarted));
            }
        }

        public bool ListHeaderVisible { get; set; } = true;

        /// <summary>
        /// The value is always computed from Mode; the setter stores nothing and only raises a
        /// notification.
        /// </summary>
        public bool ShowNotStarted { get => Mode == ZeitRuckmeldungBatchMode.New; set => OnPropertyChanged(nameof(ShowNotStarted)); }

        public bool ShowStarted { get => Mode == ZeitRuckmeldungBatchMode.Started; set => OnPropertyChanged(nameof(ShowStarted)); }


        PpsZeiterfassungBatchItemViewModel _ItemSelected;
        public PpsZeiterfassungBatchItemViewModel ItemSelected
        {
            get
            {
                return _ItemSelected;
            }
            set
            {
                if (_ItemSelected != value)
                {
                    _ItemSelected = value;
                    OnPropertyChanged(nameof(ItemSelected));
                }
            }
        }
        public string ArbeitsgaengeFilter { get; set; }

        string _mitarbeiter;

        public string Mitarbeiter
        {
            get => _mitarbeiter; set
            {
                _mitarbeiter = value;
                OnPropertyChanged(nameof(Mitarbeiter));
            }
        }

        /// <summary>
        /// Holds the token source of the most recent ProcessFilterFaBelege call, and each new call
        /// cancels the one stored here.
        /// </summary>
        private CancellationTokenSource throttleCts = new CancellationTokenSource();

        public MvvmHelpers.ObservableRangeCollection<PpsZeiterfassungBatchItemViewModel> ListSource { get; set; } = new MvvmHelpers.ObservableRangeCollection<PpsZeiterfassungBatchItemViewModel>();


        /// <summary>
        /// _filteredList is built from the list object held here when SetModeCommand runs, so after
        /// SetRueckmeldungenBatchItems swaps in a new list, SetModeCommand must run again before
        /// the new items show up.
        /// </summary>
        public List<PpsZeiterfassungBatchItemViewModel> RueckmeldungenBatchItems { get; private set; } = new List<PpsZeiterfassungBatchItemViewModel>();

        /// <summary>
        /// A deferred LINQ query, so changes to the items inside the source list still show the
        /// next time ListSource is refilled.
        /// </summary>
        IEnumerable<PpsZeiterfassungBatchItemViewModel> _filteredList;
        public PpsZeitErfassungBatchListViewModel()
        {
            // Switching mode clears ArbeitsgaengeFilter and shows the whole subset for that mode,
            // so a filter typed under one mode does not carry over.
            SetModeCommand = new AsyncCommand<ZeitRuckmeldungBatchMode>(async mode =>
           {
               try
               {
                   Mode = mode;
                   switch (mode)
                   {
                       case ZeitRuckmeldungBatchMode.Started:
                           _filteredList = RueckmeldungenBatchItems.Where(a => a.BatchRueckmeldung.IsNew == false);
                           break;
                       case ZeitRuckmeldungBatchMode.New:
                           _filteredList = RueckmeldungenBatchItems.Where(a => a.BatchRueckmeldung.IsNew == true);
                           break;
                       default:
                           break;
                   }

                   ArbeitsgaengeFilter = null;
                   ListSource.Clear();
                   ListSource.AddRange(_filteredList);
               }
               catch (Exception ex)
               {
                   ShowError(ex.Message);
               }
           });

            FilterCommand = new AsyncCommand(async () => await ProcessFilterFaBelege());
            // When the filter leaves exactly one row, that row is selected and SelectCommand runs
            // at once if it has been set, which saves a tap on a single hit.
            SubmitArbeitsgangFilterCommand = new AsyncCommand(async () =>
            {
                try
                {
                    if (ArbeitsgaengeFilter != null)
                    {
                        await ProcessFilterFaBelege();
                        if (ListSource.Count() == 1)
                        {
                            ItemSelected = ListSource[0];
                            if (SelectCommand != null) await SelectCommand.ExecuteAsync();
                        }
                    }
                }
                catch (Exception ex)
                {
                    ShowError(ex.Message);
                }
            });
        }

        public void SetRueckmeldungenBatchItems(List<PpsZeiterfassungBatchItemViewModel> items)
        {
            RueckmeldungenBatchItems = items;
        }

        /// <summary>
        /// Debounces filtering: each call swaps in its own token source and cancels the previous
        /// one. For example, calls at 0 ms and 100 ms each wait 300 ms, but the first finds its
        /// token cancelled at 300 ms and returns, so only the second refills the list, at about 400
        /// ms.
        /// </summary>
        private async Task ProcessFilterFaBelege()
        {
            try
            {
                CancellationTokenSource ownCts = new CancellationTokenSource();
                CancellationTokenSource resetCts = Interlocked.Exchange(ref throttleCts, ownCts);
                resetCts.Cancel();
                await Task.Delay(TimeSpan.FromMilliseconds(300));
                // Checks the token this call created, which a newer call cancels when it starts.
                if (ownCts.IsCancellationRequested) return;
                ListSource.Clear();
                if (string.IsNullOrEmpty(ArbeitsgaengeFilter))
                    ListSource.AddRange(_filteredList);
                else
                {
                    // The match ignores case because both sides are upper-cased, and a row matches
                    // if the text is in Matchcode or in Arbeitsgang. Arbeitsgang includes the Fa
                    // suffix, so typing part of a reference ID also matches.
                    ListSource.AddRange(_filteredList.Where(b => (!string.IsNullOrEmpty(b.Matchcode) && (b.Matchcode ?? "").ToUpper().Contains(ArbeitsgaengeFilter.ToUpper())) || (!string.IsNullOrEmpty(b.Arbeitsgang) && (b.Arbeitsgang ?? "").ToUpper().Contains(ArbeitsgaengeFilter.ToUpper()))));
                }
            }
            catch (Exception)
            {
            }
        }

    }

    public class PpsZeiterfassungBatchItemViewModel : MdeBaseViewModel
    {
        private readonly PpsZeitErfassungBatchListViewModel _parent;
        /// <summary>
        /// The parent is needed because a tap writes the selection into the list and runs the
        /// list's SelectCommand, which must be assigned before any tap.
        /// </summary>
        public PpsZeiterfassungBatchItemViewModel(PpsZeitErfassungBatchListViewModel parent)
        {
            _parent = parent;
            ItemTappedCommand = new AsyncCommand(async () =>
            {
                _parent.ItemSelected = this;
                await _parent.SelectCommand.ExecuteAsync();
            });
        }

        public MdeRueckmeldungBatchItem BatchRueckmeldung { get; set; }
        /// <summary>
        /// Only the first entry of the batch is used here, and the result is null when the batch
        /// has no entries.
        /// </summary>
        public MdeRueckMeldungenItem Reuckmeldung => BatchRueckmeldung.Rueckmeldungen.FirstOrDefault();

        public PpsArbeitsgaengeItem ArbeitsgangItem => BatchRueckmeldung.ArbeitsgangItem;

        public string Fa
        {
            get
            {
                // Fa gives "" when no entry has a nonzero ReferenzBelID, the ID in brackets when
                // the batch has exactly one entry, and otherwise "(<diverse>)". For example, two
                // entries with IDs 0 and 17 count one nonzero ID, but the total is 2, so the
                // result is "(<diverse>)".
                int faBelegCount = BatchRueckmeldung.Rueckmeldungen.FindAll(a => a.ReferenzBelID != 0).Count;
                if (faBelegCount == 0) return "";
                else return BatchRueckmeldung.Rueckmeldungen.Count == 1 ? $"({Reuckmeldung.ReferenzBelID})" : "(<diverse>)";
            }
        }

        public string Arbeitsgang
        {
            // The operation number and Fa are joined with a space, for example "20 (17)", or "20 "
            // when Fa is empty.
            get => ArbeitsgangItem.Arbeitsgangnummer + " " + Fa;
        }

        public string Matchcode { get => ArbeitsgangItem.Matchcode; }

        /// <summary>
        /// The flag is true only when the batch holds more than one entry, which is the same case
        /// where Fa shows "(&lt;diverse&gt;)".
        /// </summary>
        public bool FasSelectedVisible { get => BatchRueckmeldung.Rueckmeldungen.Count > 1; set => OnPropertyChanged(nameof(FasSelectedVisible)); }

        public IAsyncCommand FasSelectedShowCommand { get; set; }

        public IAsyncCommand ItemTappedCommand { get; private set; }

        public string CurrentRunningDuration 
        {
            get
            {
                MdeRueckMeldungenItem item = Reuckmeldung;
                if (item == null) return null;
                return item.RunningDuration.ToReadableString();
            }
        }
    }
}
