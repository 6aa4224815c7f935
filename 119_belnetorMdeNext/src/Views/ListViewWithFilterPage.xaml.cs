using belnetor.Mde.Next.Resources;
using belnetor.Mde.Next.ViewModels;
using Xamarin.Forms;
using Xamarin.Forms.Internals;
using Xamarin.Forms.Xaml;

namespace belnetor.Mde.Next.Views
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class ListViewWithFilterPage : AndroidBackButtonContentPage
    {

        public ListViewWithFilterPage(IListViewWithFilterViewModel vm)
        {
            InitializeComponent();
            
            BindingContext = vm;
            // The template comes from the view model, so one page serves different entry types.
            list.ItemTemplate = vm.ItemTemplate;

            if (EnableBackButtonOverride)
            {
                CustomBackButtonAction = () => OnBackButtonPressed();
            }
        }

        protected override void OnAppearing()
        {
            base.OnAppearing();

            var vm = (BindingContext as IListViewWithFilterViewModel);

            if (vm == null)
                return;

            if (!vm.ShowSearchFilter)
                return;

            FilterEntry.Focus();

            if (string.IsNullOrWhiteSpace(vm.Filter))
                return;

            // Deferred so the cursor is set after focus and text binding have settled; otherwise
            // it may remain at the start.
            Dispatcher.BeginInvokeOnMainThread(() =>
            {
                //Cursor at end of string
                FilterEntry.entryElement.CursorPosition = vm.Filter.Length;
            });

        }


        private bool _closing;

        protected override bool OnBackButtonPressed()
        {
            var vm = (BindingContext as MdeBaseViewModel);
            
            // A second back press while the page is popping is ignored.
            if (_closing)
                return true;
            _closing = true;
            Navigation.PopAsync();
            // Completing with null tells the awaiting caller that nothing was picked. Called a
            // second time for the same view model, TrySetResult leaves the task as it is, already
            // finished.
            vm._taskCompletionSource.TrySetResult(null);

           // Returning true marks the back press as handled.
           return true;
        }
    }
}
