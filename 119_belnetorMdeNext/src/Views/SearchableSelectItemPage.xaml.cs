/*
 * Presents a searchable list from a view model and hands the chosen item back through the view
 * model's SubmitItem callback, or null when the user backs out. The constructor wires the
 * template, binding context, cancel command and focus hook. Each time the page appears, the filter
 * entry gets focus and, if an interval is set, a timer starts that runs RefreshCommand on the main
 * thread. The timer is disposed when the page disappears.
 */
using belnetor.Mde.Next.ViewModels;
using System.Threading;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;
using belnetor.Mde.Next.Controls;

namespace belnetor.Mde.Next.Views
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class SearchableSelectItemPage : ContentPage
    {
        public ISelectItemBaseViewModel ViewModel { get; private set; }
        private Timer _timer = null;
        private int _autoRefreshIntervall = 0;
        public SearchableSelectItemPage(ISelectItemBaseViewModel viewModel,int autoRefreshIntervall)
        {
            InitializeComponent();
            
            ListSearchableSelectItem.ItemTemplate = viewModel.ItemTemplate;


            BindingContext =  viewModel;
            ViewModel = viewModel;
            // Cancelling clears the selection, so picking the same row again raises ItemSelected
            // once more.
            viewModel.SubmitCanceledCommand =  new Command(() => ListSearchableSelectItem.SelectedItem = null);
            // Only an MdeBaseViewModel gets a focus hook, and the hook ignores its argument.
            if(viewModel as MdeBaseViewModel is MdeBaseViewModel baseVm)
                baseVm.SetFocus = s => FilterEntry.Focus();

            _autoRefreshIntervall = autoRefreshIntervall;
        }

        void ListSearchableSelectItem_ItemSelected(object sender, SelectedItemChangedEventArgs e)
        {
            // Clearing the selection also raises this event, and this check keeps that from
            // submitting null.
            if (ListSearchableSelectItem.SelectedItem == null)
                return;
            ViewModel.SubmitItem?.Invoke(ListSearchableSelectItem.SelectedItem);
        }

        void ListSearchableSelectItem_ItemSelected(object sender, ItemTappedEventArgs e)
        {
        }

        protected override bool OnBackButtonPressed()
        {
            try
            {
                if (IsBusy)
                    return false;
                IsBusy = true;
                // Null tells the view model that nothing was chosen, and returning true keeps the
                // page from handling the back press itself.
                ViewModel.SubmitItem?.Invoke(null);
                return true;
            }
            finally
            {
                IsBusy = false;
            }
        }



        protected override void OnAppearing()
        {
            base.OnAppearing();

            // Queuing the focus call lets it run after the appearing pass has finished.
            Dispatcher.BeginInvokeOnMainThread(() =>
            {
                FilterEntry.Focus();
            });


            // The period is the interval times 6000 ms, so 10 gives 60000 ms.
            if (_autoRefreshIntervall > 0)
            {
                _timer = new Timer((e) =>
                 {
                     Dispatcher.BeginInvokeOnMainThread(() =>
                     {
                         // A tick is skipped while IsBusy is set.
                         if (IsBusy)
                             return;
                         IsBusy = true;
                         ViewModel.RefreshCommand?.Execute(null);
                         IsBusy = false;
                     });

                 }, null,(int)(_autoRefreshIntervall*1000*6),(int)(_autoRefreshIntervall * 1000 * 6));
            }
        }

        protected override void OnDisappearing()
        {
            base.OnDisappearing();
            // A new timer is created on each appearing, so disposing it here stops the refreshes
            // while the page is hidden.
            _timer?.Dispose();
        }

    }
}
