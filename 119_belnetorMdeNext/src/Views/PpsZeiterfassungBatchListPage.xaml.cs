/*
 * Xamarin.Forms page that lists batch items, focuses the filter field each time it appears, and
 * passes the selected item's BatchRueckmeldung to the bound view model's SelectCommand.
 */
namespace belnetor.Mde.Next.Views {
	using Controls;
	using ViewModels;
	using Xamarin.Forms;
	using Xamarin.Forms.Xaml;



	[XamlCompilation(XamlCompilationOptions.Compile)]
	public partial class PpsZeiterfassungBatchListPage : ContentPage {

		public PpsZeiterfassungBatchListPage() {
			InitializeComponent();
		}

		public PpsZeiterfassungBatchListPage(PpsZeitErfassungBatchListViewModel vm) {
			InitializeComponent();
			this.BindingContext = vm;
		}

		protected override void OnAppearing() {
			base.OnAppearing();

			this.FilterEntry.Focus();
		}

		private void ListPpsZeiterfassungBatch_ItemSelected(System.Object sender, SelectedItemChangedEventArgs e) {
			// Reads the list's SelectedItem instead of the event args; a null selection or an item
			// of another type skips the command.
			if(ListPpsZeiterfassungBatch.SelectedItem is PpsZeiterfassungBatchItemViewModel selected) {

				PpsZeitErfassungBatchListViewModel VM = this.BindingContext as PpsZeitErfassungBatchListViewModel;
				VM.SelectCommand?.Execute(selected.BatchRueckmeldung);
			}
		}

	}
}
