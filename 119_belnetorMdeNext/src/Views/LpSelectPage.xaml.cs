/*
 * Builds a page for choosing a storage location: a bound entry field plus a grid of favorite
 * buttons built from the view model's favorites. Tapping a favorite fills in its value and runs
 * the view model's submit command. The back button instead completes the view model's task source
 * with an empty pair and pops the page. IsBusy is cleared on every appearance and set by the back
 * handler, so only the first back press takes effect.
 */
using System;
using System.Threading.Tasks;
using belnetor.Mde.Next.Services;
using belnetor.Mde.Next.ViewModels;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;
using Xamarin.Forms.Extended;
using System.Linq;
using belnetor.Mde.Next.Data;

namespace belnetor.Mde.Next.Views
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class LpSelectPage : AndroidBackButtonContentPage
    {
        public LpSelectPage(LpViewModel vm)
        {
            InitializeComponent();
            // Lets the view model move keyboard focus back to the location entry; the string
            // argument is ignored.
            vm.SetFocus = s => this.LagerPlatz.Focus();
            this.BindingContext = vm;
            this.CustomBackButtonAction = () => { OnBackButtonPressed(); };

            InitFavorites(vm);
        }

        void InitFavorites(LpViewModel vm)
        {
            // Keeps location favorites that have no user or match the current user, ignoring case;
            // the descending name order places user-specific favorites before shared ones, whose
            // names are blank.
            var favs = vm.MdeBuilder.MdeBelegart.Favoriten.Where(a => a.Typ == FavoritTyp.Lagerplatz && (string.IsNullOrWhiteSpace(a.UserName) || a.UserName.ToLower() == vm.SettingsService.MdeUser.UserName.ToLower())).OrderByDescending(a => a.UserName).ThenBy(a => a.SortierIndex);
            Grid stackLayout = null;

            // Each pass builds one row of up to three buttons; for example, 7 favorites give rows
            // of 3, 3 and 1.
            for (int i = 0, rIndex = 0; i < favs.Count(); i += 3, rIndex++)
            {
                var gridRow = new Grid
                {
                    HorizontalOptions = LayoutOptions.FillAndExpand,
                };
                stackLayout = gridRow;

                FavoritesStack.Children.Add(stackLayout);

                for (int t = 0, cIng = 0; t < 3; t++, cIng++)
                {
                    var btnIndex = i + t;
                    // Safe because the inner loop stops once the last favorite has been placed.
                    var favorit = favs.ElementAt(btnIndex);

                    stackLayout.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(1, GridUnitType.Star) });

                    var btn = new Button
                    {
                        Text = favorit.Matchcode,
                        BackgroundColor = !string.IsNullOrWhiteSpace(favorit.FarbeIdHex) ? Color.FromHex(favorit.FarbeIdHex) : (Color)Xamarin.Forms.Application.Current.Resources["Interactive"],
                        TextColor = Color.White,
                        CornerRadius = 4,
                        FontSize = 16,
                        MinimumHeightRequest = 48,
                        HeightRequest = 48,
                        VerticalOptions = LayoutOptions.FillAndExpand,
                        HorizontalOptions = LayoutOptions.FillAndExpand,
                    };

                    btn.Clicked += async (s, e) =>
                    {
                        // Puts the favorite's value into the bound field, so the submit command
                        // validates it the same way as typed input.
                        vm.Kurzbezeichnung = favorit.Wert;
                        await vm.SubmitLagerplatzCommand.ExecuteAsync();
                    };

                    Grid.SetColumn(btn, cIng);
                    gridRow.Children.Add(btn);

                    if (cIng == 2)
                        break;

                    if (i + t >= favs.Count() - 1)
                        break;
                }

                // Stops after the fourth row, so at most 12 favorites are shown.
                if (rIndex >= 3)
                    break;
            }
        }

        protected override void OnAppearing()
        {
            base.OnAppearing();
            this.IsBusy = false;
            this.LagerPlatz.Focus();

            // Runs after a 100 ms delay so the selection applies once the entry has rendered; the
            // whole existing text is selected, so typing replaces it.
            this.Dispatcher.BeginInvokeOnMainThread(async () =>
            {
                // Wait for the UI to update or else the text will not get selected
                await Task.Delay(100);
                this.LagerPlatz.entryElement.CursorPosition = 0;
                if (!string.IsNullOrWhiteSpace(this.LagerPlatz.entryElement.Text))
                    this.LagerPlatz.entryElement.SelectionLength = (int)this.LagerPlatz.entryElement.Text.Length;
            });
        }

        protected override bool OnBackButtonPressed()
        {
            try
            {
                // Returning true while busy swallows repeated back presses without touching the
                // task source a second time.
                if (this.IsBusy)
                    return true;

                this.IsBusy = true;

                var vm = this.BindingContext as LpViewModel;
                // A null location and null pallet tell the awaiting caller that nothing was
                // chosen.
                vm._taskCompletionSource.SetResult(new Tuple<Data.LagerplaetzeItem, Data.PalettenItem>(null, null));

                this.Navigation.PopAsync();

                // True stops the platform's default back handling, since the page has already been
                // popped.
                return true;
            }
            catch
            {
                // SetResult throws if the task source was already completed; clearing IsBusy lets
                // a later press run again.
                this.IsBusy = false;
                throw;
            }
        }
    }
}
