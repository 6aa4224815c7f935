/*
 * Drives a page for editing one user favorite of a document type. The caller passes in the
 * document type and the favorite, and the page binds to the display properties derived from that
 * favorite. Save and delete each write through BelegartenUserFavoritenDataProvider, pop the page
 * once, and then complete _taskCompletionSource with true after a save or false after a delete.
 * Choosing a color opens a searchable list page and copies the chosen hex value into the favorite.
 */
using System;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Input;
using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.DataProviders;
using belnetor.Mde.Next.Resources;
using belnetor.Mde.Next.Tools;
using belnetor.Mde.Next.Views;
using MvvmHelpers.Commands;
using MvvmHelpers.Interfaces;
using Xamarin.Forms;

namespace belnetor.Mde.Next.ViewModels
{
	public class FavoritViewModel : MdeBaseViewModel
	{
        MdeBelegartenItem _mdeBelegart;
        BelegartenUserFavoritenItem _favoritItem;
        bool _closed;

        public IAsyncCommand SelectFarbeCommand { get; set; }
        public ICommand SaveCommand { get;  }
        public ICommand DeleteCommand { get; }

        public LayoutOptions MdeUserHandMode
        {
            get
            {
                // A null user makes the comparison false, so it gets StartAndExpand like any
                // nonzero Handmodus; only Handmodus 0 places the controls at the end.
                return SettingsService.MdeUser?.Handmodus == 0 ? LayoutOptions.EndAndExpand : LayoutOptions.StartAndExpand;
            }
        }
        public bool DeleteVisible
        {
            get => Favorit!=null && !Favorit.IsNew;
            // The setter stores nothing; it only raises a change notification so that bindings
            // re-read the value computed from Favorit.
            set => OnPropertyChanged();
        }
        public bool ValueVisible
        {
            // With no favorite, the comparison is null against an enum value, which counts as
            // unequal, so the value field is shown.
            get => Favorit?.Typ != MdeBelegArtFavoritenTypEnum.Formularschalter;
            set => OnPropertyChanged();
        }
        public Color ColorFarbeIdHex
        {
            get
            {
                // A missing favorite or a blank hex value falls back to the application's "White"
                // resource.
                if (Favorit == null || String.IsNullOrWhiteSpace(Favorit.FarbeIdHex))
                    return (Color)(Application.Current.Resources["White"]);
                else
                    return Color.FromHex(Favorit.FarbeIdHex);
            }
        }
        public decimal Progress
        {
            // Reports 1 whatever value is assigned.
            get => 1;
            set => OnPropertyChanged();
        }
        public MdeBelegartenItem MdeBelegart { get => _mdeBelegart; set { _mdeBelegart = value; OnPropertyChanged(); } }
        public BelegartenUserFavoritenItem Favorit
        {
            get => _favoritItem;
            set
            {
                _favoritItem = value;
                OnPropertyChanged(nameof(Favorit));
                // ValueVisible and ColorFarbeIdHex are derived from the favorite, so both are
                // announced again here; DeleteVisible is not.
                OnPropertyChanged(nameof(ValueVisible));
                OnPropertyChanged(nameof(ColorFarbeIdHex));
            }
        }

        public FavoritViewModel() : base()
        {

        }
        public FavoritViewModel(INavigation navigation, MdeBelegartenItem mdeBelegart,BelegartenUserFavoritenItem favoritItem) : base(navigation)
        {
            // The backing fields are set directly, so no change notifications are raised during
            // construction.
            _mdeBelegart = mdeBelegart;
            _favoritItem = favoritItem;
            SaveCommand = new AsyncCommand(() => SaveFavourite());
            DeleteCommand = new AsyncCommand(() => DeleteFavourite());
            SelectFarbeCommand = new AsyncCommand(new Func<Task>(async () =>
            {
                try
                {
                    var selected = await SelectFarbe();
                    // A null result means nothing was picked, so the color stays as it was.
                    if (selected != null)
                        Favorit.FarbeIdHex = selected.FarbeIdHex;
                    OnPropertyChanged(nameof(ColorFarbeIdHex));
                }
                catch (Exception ex)
                {
                    ShowError(ex.Message);
                }
            }));
            SetFocus?.Invoke("Matchcode");
        }
        async Task SaveFavourite()
        {
            try
            {
                await new BelegartenUserFavoritenDataProvider(Navigation).Save(Favorit);
                // A second tap while the page is popping is ignored.
                if (_closed) return;
                _closed = true;
                await Navigation.PopAsync();
                // The page is popped first, so the awaiting caller resumes only after the page is
                // gone; true marks a save.
                _taskCompletionSource.SetResult(true);
            }
            catch (Exception ex)
            {
                ShowError(ex.Message);
            }
        }
        async Task DeleteFavourite()
        {
            try
            {
                await new BelegartenUserFavoritenDataProvider(Navigation).Delete(Favorit);
                if (_closed) return;
                _closed = true;
                await Navigation.PopAsync();
                // false tells the awaiting caller that the favorite was deleted rather than saved.
                _taskCompletionSource.SetResult(false);
            }
            catch (Exception ex)
            {
                ShowError(ex.Message);
            }
        }

        async Task<MdeFarbenItemGen> SelectFarbe()
        {
            var itemTemplate = Application.Current.Resources["MdeFarbe"] as DataTemplate;

            var viewModel = new SelectItemBaseViewModel<MdeFarbenItemGen>(Navigation, itemTemplate)
            {
                Title = AppResources.CaptionColor + " " + AppResources.CaptionSelect,
                SearchCaption = AppResources.CaptionColor,
                GetExpression = async () =>
                {
                    return await new MdeFarbenDataProvider(Navigation).Get();
                }
            };
            // This is set after construction because the lambda reads the viewModel variable,
            // which can't be used inside its own object initializer. Matching is a case-sensitive
            // substring test on Bezeichnung, and it yields null while no data is loaded.
            viewModel.FilterExpression = () => { return viewModel.Data?.Where((r) => r.Bezeichnung.ToString().Contains(viewModel.Filter)); };
            return await Navigation.NavigateToListSearchable(viewModel);
        }
    }
}
