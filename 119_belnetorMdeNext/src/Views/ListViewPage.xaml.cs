/*
 * Shows a Xamarin.Forms list page with a given title and item template, filled either from a ready
 * list or from an async function called each time the page appears. Selecting an item pops the
 * page off the navigation stack. When the page disappears, the current selection, or null if none,
 * completes ListClosedTask for awaiting callers.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Threading.Tasks;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace belnetor.Mde.Next.Views
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class ListViewPage : ContentPage
    {
        public Task<object> ListClosedTask => _taskCompletionSource?.Task;

        private readonly Func<Task<IList>> _dataRequestFunction = null;
        private readonly TaskCompletionSource<object> _taskCompletionSource = new TaskCompletionSource<object>();

        /// <summary>
        /// to use if data are already available
        /// </summary>
        /// <param name="title"></param>
        /// <param name="itemTemplate"></param>
        /// <param name="itemsSource"></param>
        public ListViewPage(string title, DataTemplate itemTemplate, IList itemsSource)
        {
            InitializeComponent();

            Title = title;
            ViewList.ItemTemplate = itemTemplate;
            ViewList.ItemsSource = itemsSource;
            this.BindingContext = this;
        }

        /// <summary>
        /// to use if data retrieval is complex
        /// </summary>
        /// <param name="title"></param>
        /// <param name="itemTemplate"></param>
        /// <param name="dataRequestFunction"></param>
        public ListViewPage(string title, DataTemplate itemTemplate, Func<Task<IList>> dataRequestFunction)
        {
            InitializeComponent();

            Title = title;
            ViewList.ItemTemplate = itemTemplate;
            _dataRequestFunction = dataRequestFunction;
            this.BindingContext = this;
        }

        protected override async void OnAppearing()
        {
            base.OnAppearing();

            if (_dataRequestFunction != null)
            {
                // Runs on every appearance, so returning to this page fetches the items again and
                // replaces the old source.
                ViewList.ItemsSource = await _dataRequestFunction.Invoke();
            }
        }

        protected override void OnDisappearing()
        {
            base.OnDisappearing();

            // TrySetResult ignores every call after the first, so only the selection at the first
            // disappearance is reported.
            _taskCompletionSource.TrySetResult(ViewList.SelectedItem);
        }

        private async void ViewList_ItemSelected(object sender, SelectedItemChangedEventArgs e)
        {
            // Popping the page fires OnDisappearing, which completes the task with the item just
            // selected.
            await this.Navigation.PopAsync();
        }
    }
}
