/*
 * Lists the document types (Belegarten) of one business area, marks the current user's favourites,
 * and reloads the count of pending target documents each time the page appears. The constructor
 * wraps each Belegart in a view item, makes the page its own binding context, and builds a refresh
 * command that OnAppearing starts on a background thread. The counts are written back on the main
 * thread by matching Kennzeichen without regard to case. Tapping a row passes its Belegart to the
 * BelegartTapped callback. The favourite menu item opens a FavoritPage and, once it closes,
 * updates both the local favourites list and that Belegart's Favoriten for the current user.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Input;
using belnetor.Extensions.Http;
using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.Data.Services;
using belnetor.Mde.Next.DataProviders;
using belnetor.Mde.Next.Resources;
using belnetor.Mde.Next.ViewModels;
using MvvmHelpers.Commands;
using Xamarin.Forms;
using Xamarin.Forms.Internals;
using Xamarin.Forms.Xaml;

namespace belnetor.Mde.Next.Views
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class BelegartPage : ContentPage
    {
        private ICommand _refreshFormCommand;
        private string _bereich;
        /// <summary>
        /// Holds the subset of the passed Belegarten that have a Belegart-type favourite for the
        /// current user, and Favorite_Clicked keeps it in step with the user's edits.
        /// </summary>
        private readonly IList<MdeBelegartenItem> _favourites;

        /// <summary>
        /// The row last selected in the list; while it is null, FavoriteMenuItemCaption returns an
        /// empty string.
        /// </summary>
        private BelegartViewItem _mdeBelegartView;

        public ICommand RefreshFormCommand
        {
            get => _refreshFormCommand;
            set
            {
                _refreshFormCommand = value;
                this.OnPropertyChanged(nameof(RefreshFormCommand));
            }
        }

        public Task<MdeBelegartenItem> ListClosedTask => _taskCompletionSource?.Task;

        public Action<MdeBelegartenItem> BelegartTapped { get; set; }

        /// <summary>
        /// The setter also raises a change for TitleCaption1, because that caption is derived from
        /// this value.
        /// </summary>
        public string BelegartBereich
        {
            get => _bereich;
            set
            {
                _bereich = value;
                this.OnPropertyChanged(nameof(BelegartBereich));
                this.OnPropertyChanged(nameof(TitleCaption1));
            }
        }

        /// <summary>
        /// The setter ignores its value and only raises the change notification, so bindings read
        /// the getter again after the selected item's Favorite flag changes.
        /// </summary>
        public string FavoriteMenuItemCaption
        {
            get => _mdeBelegartView == null
                ? ""
                : _mdeBelegartView.Favorite
                    ? AppResources.FavouritesEdit : AppResources.FavouritesAdd;
            set => this.OnPropertyChanged(nameof(FavoriteMenuItemCaption));
        }

        /// <summary>
        /// Compares the area with each BelegBereich name, ignoring case, and returns the localized
        /// caption. For example, "VERKAUF" yields AppResources.Verkauf, while an unmatched or null
        /// area is returned unchanged.
        /// </summary>
        public string TitleCaption1
        {
            get
            {
                if (_bereich?.ToLower() == BelegBereich.Einkauf.ToString().ToLower())
                    return AppResources.Einkauf;
                if (_bereich?.ToLower() == BelegBereich.Verkauf.ToString().ToLower())
                    return AppResources.Verkauf;
                if (_bereich?.ToLower() == BelegBereich.Lager.ToString().ToLower())
                    return AppResources.Lager;
                if (_bereich?.ToLower() == BelegBereich.Produktion.ToString().ToLower())
                    return AppResources.Produktion;
                if (_bereich?.ToLower() == BelegBereich.Etikettierung.ToString().ToLower())
                    return AppResources.Etikettierung;
                if (_bereich?.ToLower() == BelegBereich.Sonderbelege.ToString().ToLower())
                    return AppResources.Sonderbelege;

                return _bereich;
            }
        }

        public string TitleCaption2 => SettingsService?.MdeUser.UserName;

        public readonly ISettingsService SettingsService = Startup.ServiceProvider.GetService<ISettingsService>();
        public readonly IHttpRequestProvider RequestProvider = Startup.ServiceProvider.GetService<IHttpRequestProvider>();

        private readonly TaskCompletionSource<MdeBelegartenItem> _taskCompletionSource =
            new TaskCompletionSource<MdeBelegartenItem>();

        public BelegartPage(IList<MdeBelegartenItem> belegarten)
        {
            InitializeComponent();
            BindingContext = this;

            // A Belegart counts as a favourite when any of its Favoriten has type Belegart and a
            // user name equal to the current user's, ignoring case.
            _favourites = belegarten.Where(a => a.Favoriten.Exists(f =>
                    f.Typ == FavoritTyp.Belegart && f.UserName.ToLower() == SettingsService?.MdeUser.UserName.ToLower()))
                .ToList();

            // The flag is set before the view items are built, so each favourite row starts out
            // marked.
            _favourites.ForEach(a => a.Favorite = true);

            var belViewItems = belegarten.Select(a => new BelegartViewItem
            {
                    SettingsService = SettingsService,
                    Belegart = a,
                    UserName = SettingsService?.MdeUser.UserName
                })
                .ToList();

            // The same list is captured by the refresh command, so the counts are written into the
            // rows that are shown.
            ListBelegart.ItemsSource = belViewItems;

            new MdeBaseViewModel(Navigation).ChangeBarBackgroundColor(null);

            // Requests counts only for Belegarten whose IstSollBeleg is -1, together with the
            // device's machine id. Each returned count goes to the row with the matching
            // Kennzeichen, and counts without a matching row are dropped. Any failure is shown as
            // an error message.
            RefreshFormCommand = new AsyncCommand(async () =>
            {
                try
                {
                    var anzahl = await new MdeBelegDataProvider(Navigation).GetSollbelegeAnzahl(
                        belegarten.Where(a => a.IstSollBeleg == -1),
                        SettingsService.DeviceService.MachineId(), true);

                    // Marshalled to the main thread because the command is started through
                    // Task.Run and the row updates drive the UI.
                    Device.BeginInvokeOnMainThread(() =>
                    {
                        foreach (var item in anzahl)
                        {
                            var anz =
                                belViewItems.Find(a => a.Belegart.Kennzeichen.ToLower() == item.Kennzeichen.ToLower());

                            if (anz != null)
                                anz.AnzahlSollBelege = item.Anzahl;
                        }
                    });
                }
                catch (Exception ex)
                {
                    Device.BeginInvokeOnMainThread(() => new MdeBaseViewModel(Navigation).ShowError(ex.Message));
                }
            });
        }

        protected override void OnAppearing()
        {
            base.OnAppearing();

            // Runs on every appearance, so the counts are refreshed after returning from another
            // page, and the page does not wait for the request.
            Task.Run(() => RefreshFormCommand.Execute(null));
        }


        private void ListBelegart_ItemSelected(object sender, SelectedItemChangedEventArgs e)
        {
            _mdeBelegartView = (BelegartViewItem) e.SelectedItem;
        }

        private void ListBelegart_ItemTapped(object sender, ItemTappedEventArgs e)
        {
            // Reads the list's current selection rather than the tapped item from the event
            // arguments.
            var item = ListBelegart.SelectedItem == null ? null : (BelegartViewItem) ListBelegart.SelectedItem;

            if (item != null)
                BelegartTapped?.Invoke(item.Belegart);
        }

        private async void Favorite_Clicked(object sender, EventArgs e)
        {
            try
            {
                // The menu item's binding context is the view item of the row it belongs to.
                if (!(sender is MenuItem menuItem)) return;

                var belArt = menuItem.BindingContext as BelegartViewItem;

                var favBelArt = _favourites.FirstOrDefault(a =>
                    a.Kennzeichen.ToLower() == belArt.Belegart.Kennzeichen.ToLower());

                // An existing favourite reuses the user's stored record. Otherwise a new record,
                // flagged IsNew, is built for the current mandant and user, and IsNew then selects
                // the page title.
                var fav = favBelArt != null
                    ? belArt.Belegart.Favoriten.Find(a => a.Typ == FavoritTyp.Belegart &&
                        a.UserName.ToLower() == SettingsService.MdeUser.UserName.ToLower())
                    : new BelegartenUserFavoritenItem
                    {
                            Kennzeichen = belArt.Belegart.Kennzeichen,
                            Mandant = SettingsService.Mandant,
                            UserName = SettingsService.MdeUser.UserName,
                            Typ = FavoritTyp.Belegart,
                            IsNew = true
                    };

                var vmFav = new FavoritViewModel(Navigation, belArt.Belegart, fav)
                {
                        Title = fav.IsNew ? AppResources.FavouritesAdd : AppResources.FavouritesEdit,
                        Subtitle = SettingsService.GetTranslation(belArt.Belegart.Bezeichnung)
                };

                await Navigation.PushAsync(new FavoritPage(vmFav));

                // Waits until the favourite page closes; its result, cast to bool, decides whether
                // the Belegart stays a favourite.
                belArt.Belegart.Favorite = (bool) await vmFav.ClosedTask;

                if (belArt.Belegart.Favorite)
                {
                    // Both additions are guarded by a check, so a Belegart or user record is never
                    // added twice.
                    if (!_favourites.Any(a => a.Kennzeichen.ToLower() == belArt.Belegart.Kennzeichen.ToLower()))
                        _favourites.Add(belArt.Belegart);

                    if (!belArt.Belegart.Favoriten.Exists(a => a.Typ == FavoritTyp.Belegart &&
                        a.UserName.ToLower() == SettingsService.MdeUser.UserName.ToLower()))
                        belArt.Belegart.Favoriten.Add(fav);
                }
                else
                {
                    // Removes the entry found before the page opened; if the Belegart was not a
                    // favourite, favBelArt is null and nothing is removed.
                    _favourites.Remove(favBelArt);

                    if (belArt.Belegart.Favoriten.Exists(a => a.Typ == FavoritTyp.Belegart &&
                        a.UserName.ToLower() == SettingsService.MdeUser.UserName.ToLower()))
                        belArt.Belegart.Favoriten.Remove(
                            belArt.Belegart.Favoriten.Find(a => a.Typ == FavoritTyp.Belegart &&
                                a.UserName.ToLower() == SettingsService.MdeUser.UserName.ToLower()));
                }
            }
            catch (Exception ex)
            {
                // The handler is async void, so exceptions from the lookup, the favourite page or
                // the list updates must be caught here and shown to the user.
                new MdeBaseViewModel(Navigation).ShowError(ex.Message);
            }
        }
    }
}
