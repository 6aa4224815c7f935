/*
 * A generic list-picker view model that loads items page by page through GetDataFunction, filters
 * them locally and hands back the item the user taps. GetDataCommand clears earlier state and
 * loads page 1. The bound collection's OnLoadMore then fetches the following pages, and every
 * loaded item is kept in ResultItems. FilterCommand waits 300 ms, then rebuilds Items from
 * ResultItems alone, so items that are not yet loaded are never searched. Once a filter has run,
 * FilterChanged stops paging until GetDataCommand runs again. ItemSelectedCommand pops the page
 * and then passes the selection to SetResult.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using belnetor.Mde.Next.Data;
using MvvmHelpers;
using MvvmHelpers.Commands;
using MvvmHelpers.Interfaces;
using Xamarin.Forms;
using Xamarin.Forms.Extended;
using belnetor.Mde.Next.Resources;

namespace belnetor.Mde.Next.ViewModels
{
    public class ListViewWithFilterViewModel<T> : MdeBaseViewModel, IListViewWithFilterViewModel
    {
        private Func<T, bool> _filterFunction;
        
        public int PageSize { get; set; } = 100;
        private int TotalItems { get; set; }
        public string Title2 { get; set; }
        /// <summary>
        /// This is computed on each read and raises no notification of its own, so the commands
        /// raise its change after they alter Items.
        /// </summary>
        public bool IsVisibleNoEntry => Items.Count==0;

        /// <summary>
        /// A new source replaces this one on every filter request, and cancelling the old one
        /// aborts the delay that was still pending.
        /// </summary>
        protected internal CancellationTokenSource throttleCts = new CancellationTokenSource();

        /// <summary>
        /// Holds every item loaded so far, whatever the filter; Items shows either all of these or
        /// the filtered subset.
        /// </summary>
        private List<T> ResultItems { get; set; }= new List<T>();

        public InfiniteScrollCollection<T> Items { get; private set; }

        public IAsyncCommand ItemSelectedCommand { get; set; }
        public IAsyncCommand GetDataCommand { get; }
        public IAsyncCommand FilterCommand { get; }

        /// <summary>
        /// Receives a 1-based page number and the page size, and returns that page together with
        /// the total count.
        /// </summary>
        public Func<int, int, Task<SearchResult<T>>> GetDataFunction { get; set; }

        public Func<T, bool> FilterFunction
        {
            get => _filterFunction;
            set
            {
                _filterFunction = value;
                OnPropertyChanged(nameof(FilterFunction));
                // ShowSearchFilter is derived from this property, so both notify.
                OnPropertyChanged(nameof(ShowSearchFilter));
            }
        }

        public bool FilterChanged { get; set; }

        public string SearchCaption { get; set; }= AppResources.CaptionFilter;

        public string Filter { get; set; }

        public bool ShowSearchFilter => FilterFunction != null;

        public DataTemplate ItemTemplate { get; set; }
        public T SelectedObject
        {
            get => _selectedObject;
            set
            {
                _selectedObject = value;
                OnPropertyChanged(nameof(SelectedObject));
            }
        }

        private T _selectedObject;
        internal bool _itemSubmitted;

        public ListViewWithFilterViewModel():base()
        {
            ItemSelectedCommand = new AsyncCommand(async () =>
            {
                // An item equal to default(T) counts as no selection.
                if (EqualityComparer<T>.Default.Equals(SelectedObject, default(T)))
                    return;
                // A second tap while the page is popping is ignored.
                if (_itemSubmitted) return;
                _itemSubmitted = true;
                await Navigation.PopAsync();
                SetResult(SelectedObject);
            });

            // Paging goes on only while fewer items are loaded than the reported total and no
            // filter has been applied.
            Items = new InfiniteScrollCollection<T>
            {
                OnLoadMore = async () =>
                {
                    try
                    {
                        IsBusy = true;
                        // The next page comes from the loaded count; for example, 200 loaded with
                        // PageSize 100 gives 200/100+1 = 3.
                        var page = ResultItems.Count / PageSize + 1;

                        var items = GetDataFunction != null ? await GetDataFunction.Invoke(page, PageSize):null;

                        if (items == null)
                            return null;

                        TotalItems = items.TotalItems;
                        ResultItems.AddRange(items.Items);

                        return items.Items;
                    }
                    catch (Exception ex)
                    {
                        ShowError(ex.Message);
                        // The error is shown and an empty page is returned in place of throwing.
                        return Enumerable.Empty<T>();
                    }
                    finally
                    {
                        IsBusy = false;
                    }
                },
                OnCanLoadMore = () => ResultItems.Count < TotalItems && !FilterChanged
            };

            FilterCommand = new AsyncCommand(async () =>
            {
                try
                {
                    if (FilterFunction != null)
                    {
                        // Exchange installs the fresh source and cancels the previous one, so of
                        // several quick requests only the last one finishes its delay.
                        Interlocked.Exchange(ref throttleCts, new CancellationTokenSource())
                            .Cancel();

                        FilterChanged = true;
                        await Task.Delay(TimeSpan.FromMilliseconds(300), throttleCts.Token)
                            .ContinueWith((task) =>
                                {
                                    Items.Clear();
                                    var result = ResultItems.Where((T o)=> FilterFunction(o));
                                    if (result.Any())
                                        Items.AddRange(result);
                                },
                                CancellationToken.None,
                                TaskContinuationOptions.OnlyOnRanToCompletion,
                                TaskScheduler.FromCurrentSynchronizationContext());
                        
                        OnPropertyChanged(nameof(IsVisibleNoEntry));
                    }
                }
                catch
                {
                }
            });
            
            GetDataCommand = new AsyncCommand(async () =>
            {
                // Paging is enabled again, and the loaded data is discarded before page 1 is
                // requested.
                FilterChanged = false;
                ResultItems = new List<T>();

                TotalItems = 0;
                
                var items = GetDataFunction != null ? await GetDataFunction.Invoke(1, PageSize) : null;
                
                if (items != null)
                {
                    TotalItems = items.TotalItems;

                    Items.Clear();

                    // With no item list, Items stays cleared and ResultItems stays empty, so the
                    // no-entry state shows.
                    if (items.Items == null)
                    {
                        OnPropertyChanged(nameof(IsVisibleNoEntry));
                        return;
                    }
                    
                    ResultItems = items.Items.ToList();

                    if(ResultItems.Any())
                        Items.AddRange(ResultItems);
                    
                    OnPropertyChanged(nameof(IsVisibleNoEntry));
                }               
            });
        }

        /// <summary>
        /// This constructor also sets the Navigation that ItemSelectedCommand pops.
        /// </summary>
        public ListViewWithFilterViewModel(INavigation nav):this()
        {
            Navigation = nav;
        }

        public void SetResult(object o)
        {
            _taskCompletionSource.SetResult(o);
        }
    }
}
