// Stand-in for Xamarin.Forms.Extended.InfiniteScrolling (not served by NuGet here): a collection
// that loads its next page through OnLoadMore when the list reaches its last item, and the list
// behaviour that asks for it.
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Threading.Tasks;

namespace Xamarin.Forms.Extended
{
    public interface IInfiniteScrollLoader
    {
        bool CanLoadMore { get; }
        Task LoadMoreAsync();
    }

    public interface IInfiniteScrollLoading
    {
        bool IsLoadingMore { get; }
        event EventHandler<LoadingMoreEventArgs> LoadingMore;
    }

    public class LoadingMoreEventArgs : EventArgs
    {
        public LoadingMoreEventArgs(bool isLoadingMore) { IsLoadingMore = isLoadingMore; }
        public bool IsLoadingMore { get; }
    }

    public class InfiniteScrollCollection<T> : ObservableCollection<T>, IInfiniteScrollLoader, IInfiniteScrollLoading
    {
        bool _isLoadingMore;

        public InfiniteScrollCollection() { }
        public InfiniteScrollCollection(IEnumerable<T> collection) : base(collection) { }

        public Action OnBeforeLoadMore { get; set; }
        public Action OnAfterLoadMore { get; set; }
        public Action<Exception> OnError { get; set; }
        public Func<bool> OnCanLoadMore { get; set; }
        public Func<Task<IEnumerable<T>>> OnLoadMore { get; set; }

        public virtual bool CanLoadMore => OnCanLoadMore?.Invoke() ?? true;

        public bool IsLoadingMore
        {
            get => _isLoadingMore;
            private set
            {
                if (_isLoadingMore == value) return;
                _isLoadingMore = value;
                OnPropertyChanged(new System.ComponentModel.PropertyChangedEventArgs(nameof(IsLoadingMore)));
                LoadingMore?.Invoke(this, new LoadingMoreEventArgs(value));
            }
        }

        public event EventHandler<LoadingMoreEventArgs> LoadingMore;

        public void AddRange(IEnumerable<T> items)
        {
            foreach (var item in items.ToList()) Add(item);
        }

        public async Task LoadMoreAsync()
        {
            try
            {
                IsLoadingMore = true;
                OnBeforeLoadMore?.Invoke();
                var result = OnLoadMore == null ? null : await OnLoadMore();
                if (result != null) AddRange(result);
            }
            catch (Exception ex) when (OnError != null)
            {
                OnError(ex);
            }
            finally
            {
                IsLoadingMore = false;
                OnAfterLoadMore?.Invoke();
            }
        }
    }

    /// <summary>Asks the bound collection for its next page when the list shows its last item.</summary>
    public class InfiniteScrollBehavior : Behavior<ListView>
    {
        public static readonly BindableProperty IsLoadingMoreProperty =
            BindableProperty.Create(nameof(IsLoadingMore), typeof(bool), typeof(InfiniteScrollBehavior), false, BindingMode.OneWayToSource);

        ListView _list;

        public bool IsLoadingMore { get => (bool)GetValue(IsLoadingMoreProperty); private set => SetValue(IsLoadingMoreProperty, value); }

        protected override void OnAttachedTo(ListView bindable)
        {
            base.OnAttachedTo(bindable);
            _list = bindable;
            BindingContext = bindable.BindingContext;
            bindable.BindingContextChanged += OnListBindingContextChanged;
            bindable.ItemAppearing += OnItemAppearing;
        }

        protected override void OnDetachingFrom(ListView bindable)
        {
            bindable.BindingContextChanged -= OnListBindingContextChanged;
            bindable.ItemAppearing -= OnItemAppearing;
            _list = null;
            base.OnDetachingFrom(bindable);
        }

        void OnListBindingContextChanged(object sender, EventArgs e) => BindingContext = _list?.BindingContext;

        async void OnItemAppearing(object sender, ItemVisibilityEventArgs e)
        {
            if (IsLoadingMore || !(_list?.ItemsSource is IInfiniteScrollLoader loader)) return;
            var items = _list.ItemsSource as System.Collections.IList;
            if (items == null || items.Count == 0 || !Equals(items[items.Count - 1], e.Item) || !loader.CanLoadMore) return;
            IsLoadingMore = true;
            try { await loader.LoadMoreAsync(); }
            finally { IsLoadingMore = false; }
        }
    }
}
