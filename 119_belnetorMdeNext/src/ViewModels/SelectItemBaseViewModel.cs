/*
 * Backs a page that lists items and hands one chosen item back to an awaiting caller. Callers set
 * GetExpression to load all items and FilterExpression to return the filtered ones; each command
 * quietly does nothing while its function is null. GetDataCommand fills Data and ListSource.
 * FilterCommand waits 300 ms and refills ListSource only if no newer call came in meanwhile, and
 * RefreshCommand runs loading and then filtering. A choice arrives through SubmitCommand or
 * SubmitItem, which completes _taskCompletionSource and navigates back.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using System.Collections.Specialized;
using System.Windows.Input;
using MvvmHelpers.Commands;
using MvvmHelpers;
using MvvmHelpers.Interfaces;
using Xamarin.Forms;

namespace belnetor.Mde.Next.ViewModels
{
    public class SelectItemBaseViewModel<T> : MdeBaseViewModel, ISelectItemBaseViewModel
    {
        /// <summary>
        /// The list binds to ListSource. Data keeps the last full load, while ListSource may hold a
        /// filtered subset.
        /// </summary>
        public ObservableRangeCollection<T> ListSource { get; set; } = new ObservableRangeCollection<T>();

        IEnumerable<T> _data;
        public IEnumerable<T> Data
        {
            get
            {
                // Never null: an unset or null-assigned Data reads as an empty sequence.
                if (_data == null)
                    _data = Enumerable.Empty<T>();
                return _data;
            }

            set { _data = value; }
        }

        public string Title2 { get; set; }
        string _filter;

        public string Filter
        {
            get { return _filter; }
            set { _filter = value; OnPropertyChanged(nameof(Filter)); }
        }

        public string SearchCaption { get; set; }

        public DataTemplate ItemTemplate { get; set; }

        public IAsyncCommand GetDataCommand { get; set; }
        public Func<Task<IEnumerable<T>>> GetExpression { get; set; }

        public IAsyncCommand FilterCommand { get; set; }
        public Func<IEnumerable<T>> FilterExpression { get; set; }

        public bool IsPullToRefreshEnabled { get; set; }

        bool _isRefreshing;
        public bool IsRefreshing
        {
            get { return _isRefreshing; }
            set { _isRefreshing = value; OnPropertyChanged(nameof(IsRefreshing)); }
        }
        public ICommand RefreshCommand { get; set; }

        public ICommand SubmitCommand { get; set; }
        public ICommand SubmitCanceledCommand { get; set; }
        public Action<Object> SubmitItem { get; set; }
        /// <summary>
        /// Shared by every FilterCommand call; each call swaps in a new source and cancels the
        /// previous one.
        /// </summary>
        protected internal CancellationTokenSource throttleCts = new CancellationTokenSource();
        private bool _itemSubmitted;

        public SelectItemBaseViewModel(INavigation navigation, DataTemplate itemTemplate)
        {
            Navigation = navigation;
            ItemTemplate = itemTemplate;

            FilterCommand = new AsyncCommand(async () =>
            {
                try
                {
                    // A blank filter returns at once and leaves ListSource as it was.
                    if (string.IsNullOrWhiteSpace(Filter))
                        return;

                    if (FilterExpression == null)
                        return;

                    Interlocked.Exchange(ref throttleCts, new CancellationTokenSource()).Cancel();
                    // The continuation runs only when the delay finished without being cancelled,
                    // and it runs on the captured synchronization context, so ListSource changes
                    // happen on the thread that ran the command. A call that was overtaken by a
                    // newer one ends in TaskCanceledException, which is swallowed below.
                    await Task.Delay(TimeSpan.FromMilliseconds(300), throttleCts.Token)
                    // if task has been cancelled, the continuation is ignored
                    .ContinueWith(_ => {
                        ListSource.Clear();
                        var result = FilterExpression?.Invoke();
                        if (result != null)
                            ListSource.AddRange(result, NotifyCollectionChangedAction.Add);
                    }, CancellationToken.None, TaskContinuationOptions.OnlyOnRanToCompletion, TaskScheduler.FromCurrentSynchronizationContext());
                }
                catch (TaskCanceledException) {
                }
                catch (Exception ex) {
                    ShowError(ex.Message);
                }

            });

            SubmitCommand = new AsyncCommand(async () =>
            {
                var result = FilterExpression?.Invoke();
                // Submitting works only when the filter yields exactly one item; zero or several
                // items do nothing.
                if (result == null || result.Count() != 1)
                    return;

                // Sets the awaited result before going back, and goes back only if no result was
                // set before.
                if (!_taskCompletionSource.TrySetResult(result.First()))
                    return;
                await Navigation.PopAsync();
            });

            SubmitItem = async (item) => {
                    // Goes back first, and only then completes the awaited result with the tapped
                    // item; a second tap or submit after an item was chosen is ignored.
                    if (_itemSubmitted || _taskCompletionSource.Task.IsCompleted)
                        return;
                    _itemSubmitted = true;
                    await Navigation.PopAsync();
                    _taskCompletionSource.TrySetResult((T)item);
            };

            GetDataCommand = new AsyncCommand(async () =>
            {
                try
                {
                    if (GetExpression == null)
                        return;

                    Data = await GetExpression();
                    // A null load counts as empty, and ListSource is replaced as a whole.
                    if (Data == null)
                        Data = Enumerable.Empty<T>();

                    ListSource.Clear();
                    ListSource.AddRange(Data, NotifyCollectionChangedAction.Add);
                }
                catch (Exception ex)
                {
                    ShowError(ex.Message);
                }
            });

            RefreshCommand = new AsyncCommand(async () =>
            {
                IsRefreshing = true;
                // The full list from the load is shown first, and an active filter then replaces
                // it after its 300 ms wait.
                await GetDataCommand.ExecuteAsync();
                await FilterCommand.ExecuteAsync();
                IsRefreshing = false;
            });
        }
    }
}
