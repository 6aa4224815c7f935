/*
 * Page showing a list that focuses its filter field on each appearance and forwards list
 * selections to the view model's select command.
 */
using belnetor.Mde.Next.ViewModels;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace belnetor.Mde.Next.Views
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class FaBelegZeitListPage : ContentPage
    {
        public FaBelegZeitListPage()
        {

            InitializeComponent();
        }

        public FaBelegZeitListPage(PpsZeiterfassungListViewModel vm)
        {
            InitializeComponent();
            BindingContext = vm;
        }


        protected override void OnAppearing()
        {
            base.OnAppearing();
            // Runs on every appearance, so returning to the page puts input back into the filter
            // field.
            FilterEntry.Focus();
        }

        private void ListFaBelegZeit_ItemSelected(object sender, SelectedItemChangedEventArgs e)
        {
            var selecteditem = ListFaBelegZeit.SelectedItem ?? null;
            var vm = BindingContext as PpsZeiterfassungListViewModel;
            // The item can be null when the selection is cleared, and nothing runs if
            // SelectCommand is unset.
            vm.SelectCommand?.Execute(selecteditem);
        }
    }
}
