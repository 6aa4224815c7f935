/*
 * Drives a time-booking list of production orders. A mode chosen through SetModeCommand narrows
 * the full FaBelege list to the orders that fit that mode, and a debounced text filter narrows
 * that set again into ListSource, the collection the view binds to. The mode's set is kept in
 * _faBelegeFilteredMode, which filtering reuses, so a mode must be set before FilterCommand runs.
 * Each filter pass first executes RequeryDataCommand, which is assigned from outside, and only
 * then rebuilds ListSource.
 */
using belnetor.Mde.Next.Data;
using MvvmHelpers;
using MvvmHelpers.Commands;
using MvvmHelpers.Interfaces;
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using Xamarin.Essentials;

namespace belnetor.Mde.Next.ViewModels
{
    public class PpsZeiterfassungListViewModel : MdeBaseViewModel
    {
        private ZeitRmMode _mode;
        private string _mitarbeiter;

        /// <summary>
        /// Holds a deferred LINQ query, or the list itself in Admin mode, over the list FaBelege
        /// referred to when the mode was set. Refilling that same list changes what it yields;
        /// assigning a new list to FaBelege does not.
        /// </summary>
        private IEnumerable<FaBelegZeitItem> _faBelegeFilteredMode;

        public IAsyncCommand<FaBelegZeitItem> SelectCommand { get; set; }

        public Command<ZeitRmMode> SetModeCommand { get; set; }

        public IAsyncCommand SubmitFaInputCommand { get; set; }

        public IAsyncCommand SwitchMitarbeiterCommand { get; set; }

        public IAsyncCommand FilterCommand { get; set; }

        public IAsyncCommand RequeryDataCommand { get; set; }

        public PpsZeiterfassungListViewModel()
        {
            SetModeCommand = new Command<ZeitRmMode>(m =>
            {
                try
                {
                    Mode = m;

                    switch (m)
                    {
                        case ZeitRmMode.Admin:
                            _faBelegeFilteredMode = FaBelege;
                            break;
                        case ZeitRmMode.Start:
                            // Start and PauseOrEnd split orders by whether CurrentRunningDuration
                            // holds text, so an order with a duration never appears in the Start
                            // list.
                            _faBelegeFilteredMode = FaBelege.Where(b => string.IsNullOrEmpty(b.CurrentRunningDuration));
                            break;
                        case ZeitRmMode.PauseOrEnd:
                            // A running order is offered for pause or end only when its running
                            // record has a blank mark or the same mark as MdeBelegkennzeichen; a
                            // record marked "A" is hidden when MdeBelegkennzeichen is "B".
                            _faBelegeFilteredMode = FaBelege.Where(b => !string.IsNullOrEmpty(b.CurrentRunningDuration)).Where(a => string.IsNullOrWhiteSpace(a.GetRunningZeitRueckmeldung?.MdeBelegkennzeichen) || a.GetRunningZeitRueckmeldung?.MdeBelegkennzeichen == MdeBelegkennzeichen);
                            break;

                        // Any other mode keeps the previous filtered set and just reloads it into
                        // the list.
                        default:
                            break;
                    }

                    ListSource.Clear();
                    ListSource.AddRange(_faBelegeFilteredMode, NotifyCollectionChangedAction.Add);
                }
                catch (Exception ex)
                {
                    ShowError(ex.Message);
                }
            });

            FilterCommand = new AsyncCommand(async () =>
            {
                await ProcessFilterFaBelege();
            });
        }

        public ZeitRmMode Mode
        {
            get
            {
                return _mode;
            }
            // The three visibility flags are derived from Mode, so each set raises their
            // notifications again.
            set
            {
                _mode = value;

                OnPropertyChanged(nameof(ListHeaderVisible));
                OnPropertyChanged(nameof(ShowStarted));
                OnPropertyChanged(nameof(ShowNotStarted));
            }
        }

        public bool ListHeaderVisible { get => Mode != ZeitRmMode.Admin; set => OnPropertyChanged(nameof(ListHeaderVisible)); }
        public bool ShowNotStarted { get => Mode == ZeitRmMode.Start; set => OnPropertyChanged(nameof(ShowNotStarted)); }
        public bool ShowStarted { get => Mode == ZeitRmMode.PauseOrEnd; set => OnPropertyChanged(nameof(ShowStarted)); }

        public string FaBelegeFilter { get; set; }
        public string FaBelegeFilterPosition { get; set; }
        public string MdeBelegkennzeichen { get; set; }
        public string Mitarbeiter
        {
            get
            {
                return _mitarbeiter;
            }
            set
            {
                _mitarbeiter = value;
                OnPropertyChanged(nameof(Mitarbeiter));
            }
        }

        public bool Filtering { get; set; }

        /// <summary>
        /// Starts with an instance so the first filter call has a source to swap out and cancel.
        /// </summary>
        private CancellationTokenSource throttleCts = new CancellationTokenSource();
        public ObservableRangeCollection<FaBelegZeitItem> ListSource { get; set; } = new ObservableRangeCollection<FaBelegZeitItem>();

        public List<FaBelegZeitItem> FaBelege { get; set; } = new List<FaBelegZeitItem>();

        public async Task ProcessFilterFaBelege()
        {
            try
            {
                CancellationTokenSource ownCts = new CancellationTokenSource();
                // Swapping in this call's own source and cancelling the previous one debounces
                // typing: of calls made within 300 ms of each other, only the last gets past the
                // check below.
                Interlocked.Exchange(ref throttleCts, ownCts).Cancel();
                await Task.Delay(TimeSpan.FromMilliseconds(300));

                // This checks the source this call created, so a call that was replaced during
                // the delay stops here. A call arriving while another is still filtering is
                // dropped rather than queued.
                if (ownCts.IsCancellationRequested || Filtering)
                {
                    return;
                }
            }
            catch (Exception ex)
            {
                ShowError(ex.Message);
                return;
            }

            try
            {
                Filtering = true;

                // Splits an input like "1234/2": with no stored position it becomes
                // FaBelegeFilterPosition "1234/2" and FaBelegeFilter "1234". If the filter later
                // changes to "999", which differs from the stored part before the slash, both
                // become "999".
                if ((string.IsNullOrWhiteSpace(FaBelegeFilterPosition) && FaBelegeFilter?.Contains("/") == true) ||
                    (!string.IsNullOrWhiteSpace(FaBelegeFilterPosition) && FaBelegeFilterPosition.Split('/')[0] != FaBelegeFilter))
                {
                    FaBelegeFilterPosition = FaBelegeFilter;
                    FaBelegeFilter = FaBelegeFilter.Split('/')[0];
                }

                // The requery runs before the rebuild so the deferred mode set can enumerate
                // refreshed data.
                await RequeryDataCommand?.ExecuteAsync();
                ListSource.Clear();

                if (string.IsNullOrWhiteSpace(FaBelegeFilter))
                {
                    ListSource.AddRange(_faBelegeFilteredMode, NotifyCollectionChangedAction.Add);
                }
                else
                {
                    // Matchcode and Projektnummer match case-insensitively and BelId as digits, so
                    // the filter "12" keeps an order with BelId 5120 or matchcode "ab12".
                    ListSource.AddRange(_faBelegeFilteredMode.Where(b => (b.Matchcode ?? string.Empty).ToUpper().Contains(FaBelegeFilter.ToUpper()) || b.BelId.ToString().Contains(FaBelegeFilter) || (b.Projektnummer ?? string.Empty).ToUpper().Contains(FaBelegeFilter.ToUpper())), NotifyCollectionChangedAction.Add);
                }
            }
            catch (Exception ex)
            {
                ShowError(ex.Message);
            }
            finally
            {
                // Reset in finally so a failed pass does not block later calls, which are dropped
                // while Filtering is true.
                Filtering = false;
            }
        }
    }
}
