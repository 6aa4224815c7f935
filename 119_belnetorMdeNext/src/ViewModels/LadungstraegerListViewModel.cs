/*
 * Shows and edits a list of carrier items with counts and a main flag, then hands the list back as
 * MdeBelegLadungstraeger records. One constructor fills the list from a document position plus
 * extra carrier entries, the other from the builder's document filtered by the given mode; both
 * then call InitCommands. The search command and a typed or scanned code both end in
 * SubmitUserInputCommand, which opens a count popup through GetUserInputPopUpValues and then adds
 * or updates an item. SubmitCommand pops the page and completes the inherited
 * _taskCompletionSource with the list. IsBusy keeps the count popup and the delete dialog from
 * opening twice.
 */
using MvvmHelpers;
using MvvmHelpers.Commands;
using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.Builders;
using belnetor.Mde.Next.Services;
using belnetor.Mde.Next.Tools;
using belnetor.Mde.Next.Views;
using belnetor.Mde.Next.Resources;
using Xamarin.Forms.Internals;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Input;
using Rg.Plugins.Popup.Services;
using Xamarin.Forms;
using System.Collections.Specialized;

namespace belnetor.Mde.Next.ViewModels
{
    public class LadungstraegerListViewModel : MdeBaseViewModel
    {
        /// <summary>
        /// Set only by SubmitCommand and never reset here, so one instance delivers its result at
        /// most once.
        /// </summary>
        private bool _submitted;
        public ICommand SearchLagungstraegerCommand { get; set; }

        #region Anzeige Hand-/Maschinenmodus

        public LayoutOptions MdeUserHandMode
        {
            get
            {
                var handMode = (SettingsService.MdeUser?.Handmodus).GetValueOrDefault();
                // A hand mode of 0, or no user, places the controls at the end. Any other value
                // places them at the start.
                return handMode == 0 ? LayoutOptions.EndAndExpand : LayoutOptions.StartAndExpand;
            }
        }

        #endregion

        private string _userInput;

        /// <summary>
        /// The setter raises a change on every set, even for the same value, so clearing it after
        /// each input always refreshes the entry.
        /// </summary>
        public string UserInput
        {
            get => _userInput;
            set
            {
                _userInput = value;
                OnPropertyChanged(nameof(UserInput));
            }
        }

        public ICommand SubmitCommand { get; set; }

        public ICommand SubmitUserInputCommand { get; set; }

        /// <summary>
        /// Filled by the constructors, changed by SubmitUserInputCommand and DeleteItem, and read
        /// by SubmitCommand to build the result.
        /// </summary>
        public ObservableRangeCollection<LadungstraegerItemViewModel> Ladungstraegers { get; set; } = new ObservableRangeCollection<LadungstraegerItemViewModel>();

        /// <summary>
        /// Set to true only by the position constructor; it decides whether the count popup shows
        /// the main-carrier checkbox and its title.
        /// </summary>
        public bool LadungstraegerPosition { get; set; } = false;


        /// <summary>
        /// Leaves all three commands null and passes no navigation to the base.
        /// </summary>
        public LadungstraegerListViewModel()
        {

        }

        public LadungstraegerListViewModel(INavigation nav, MdeBelegPosition pos, IEnumerable<LadungstraegerItem> stammItems, IEnumerable<MdeBelegPositionLadungstraeger> ladungstraeger) : base(nav)
        {
            LadungstraegerPosition = true;
            {
                // The main flag is copied from the position's own carriers here.
                Ladungstraegers.AddRange(pos.Ladungstraeger.Select(_ => new LadungstraegerItemViewModel { Parent = this, Ladungstrager = stammItems.FirstOrDefault(l => l.Ladungstraeger == _.Ladungstraeger), Anzahl=_.Anzahl, IstHauptLadungstraeger = _.IstHauptLadungstraeger}), NotifyCollectionChangedAction.Add);

            }
            if (ladungstraeger.Any())
            {
                foreach (MdeBelegPositionLadungstraeger lt in ladungstraeger)
                {
                    // Codes are compared case-sensitively here, while SubmitUserInputCommand
                    // ignores case.
                    if (!this.Ladungstraegers.Any(a => a.LadungstragerKennzeichen == lt.Ladungstraeger))
                    {
                        // A main carrier with count 0 starts at 1 and a non-main one with count 0
                        // starts at 0; the next line lets any nonzero count win, so a count of 3
                        // stays 3 either way.
                        var itemViewModel = new LadungstraegerItemViewModel { Parent = this, Ladungstrager = stammItems.FirstOrDefault(l => l.Ladungstraeger == lt.Ladungstraeger), IstHauptLadungstraeger = lt.IstHauptLadungstraeger, Anzahl = lt.IstHauptLadungstraeger ? 1 : 0 };
                        if (lt.Anzahl != 0) itemViewModel.Anzahl = lt.Anzahl;
                        this.Ladungstraegers.Add(itemViewModel);
                    }
                }
            }
            // The default mode tags every submitted record with the enum's zero value as its
            // Verursacher.
            InitCommands(stammItems, default(LadungstraegerVerursacher));
        }

        /// <summary>
        /// Only entries whose Verursacher equals the mode and that have a count are taken; the main
        /// flag is not copied, so every item starts as non-main.
        /// </summary>
        public LadungstraegerListViewModel(INavigation nav, MdeBelegBuilderBase mdeBuilder, LadungstraegerVerursacher mode, IEnumerable<LadungstraegerItem> stammItems) : base(nav)
        {
            Ladungstraegers.AddRange(mdeBuilder.MdeBeleg.Ladungstraeger.Where(a => a.Verursacher == (int)mode && a.Anzahl.HasValue).Select(_ => new LadungstraegerItemViewModel {Parent = this, Ladungstrager = stammItems.FirstOrDefault(l => l.Ladungstraeger == _.Ladungstraeger), Anzahl = _.Anzahl.GetValueOrDefault() }), NotifyCollectionChangedAction.Add);

            InitCommands(stammItems, mode);
        }

        /// <summary>
        /// All three commands capture stammItems; the mode is used only to tag the submitted
        /// records.
        /// </summary>
        private void InitCommands(IEnumerable<LadungstraegerItem> stammItems, LadungstraegerVerursacher mode)
        {
            this.SearchLagungstraegerCommand = new AsyncCommand(async () =>
            {
                try
                {
                    var defaultTemplate = Application.Current.Resources["LadungstraegerDataTemplate"] as DataTemplate;
                    var viewModel = new SelectItemBaseViewModel<LadungstraegerItem>(Navigation, defaultTemplate)
                    {
                        Title = AppResources.CaptionSelectLadungstraeger,
                        SearchCaption = AppResources.CaptionSelectLadungstraeger,
                        GetExpression = async () =>
                        {
                            // Always hands back the captured sequence wrapped in a completed task,
                            // so the list is not reloaded.
                            return await Task.FromResult(stammItems);
                        },
                    };
                    // Matches case-insensitively on the code or the Matchcode, with a null
                    // Matchcode treated as empty; a filter of "pal" matches code "PAL1" or
                    // Matchcode "Palette".
                    viewModel.FilterExpression = () => { return viewModel.Data.Where(b => b.Ladungstraeger.ToString().ToLower().Contains(viewModel.Filter.ToLower()) || (b.Matchcode ?? "").ToLower().Contains(viewModel.Filter.ToLower())); };

                    var item = await Navigation.NavigateToListSearchable(viewModel);
                    // A picked item takes the same path as a typed code, so the count popup opens
                    // for it too.
                    if (item != null)
                    {
                        UserInput = item.Ladungstraeger;
                        SubmitUserInputCommand?.Execute(null);
                    }
                }
                catch (Exception e)
                {
                    ShowError(e.Message);
                }
            });

            this.SubmitCommand = new AsyncCommand(async () =>
            {
                try
                {
                    // The page is popped before the result is set. If popping throws, the result
                    // is never set and the caller keeps waiting. A second submit is ignored.
                    if (_submitted) return;
                    _submitted = true;
                    await Navigation.PopAsync();
                    // Each list item becomes one record that carries its code, count, weight and
                    // main flag, with the mode cast to short as its Verursacher.
                    _taskCompletionSource.SetResult(Ladungstraegers.Select(a => new MdeBelegLadungstraeger { Ladungstraeger = a.LadungstragerKennzeichen, Verursacher = (short)mode, Anzahl = a.Anzahl, Gewicht=a.Gewicht, IstHauptLadungstraeger=a.IstHauptLadungstraeger}));
                }
                catch (Exception ex)
                {
                    ShowError(ex.Message);
                }
            });

            this.SubmitUserInputCommand = new AsyncCommand(async () =>
            {

                try
                {
                    // Blank input does nothing except the clearing in finally.
                    if (!string.IsNullOrWhiteSpace(UserInput))
                    {
                        // The list is searched first and the master data second, both ignoring
                        // case, so "ab12" finds "AB12".
                        var item = Ladungstraegers.FirstOrDefault(a => a.LadungstragerKennzeichen.ToLower() == UserInput.ToLower());
                        bool isUserItem = false;
                        if (item == null)
                        {
                            var ladungstraeger = stammItems.FirstOrDefault(a => a.Ladungstraeger.ToLower() == UserInput.ToLower());
                            // An unknown code is dropped silently; finally still clears the input
                            // and resets focus.
                            if (ladungstraeger == null) return;
                            isUserItem = true;
                            item = new LadungstraegerItemViewModel() { Parent = this, Ladungstrager = ladungstraeger, Anzahl=1 };
                        }

                        // The result is null when another popup is already running, and then
                        // nothing changes.
                        var result = await GetUserInputPopUpValues(item);
                        // Carriers picked from the master data are added to the list. A scan of a
                        // carrier that is already listed opens the popup with its values and the
                        // result updates the existing item.
                        if (result != null)
                        {
                            // Clears the main flag on every item already in the list before the
                            // item is updated, so it ends up as the only one marked
                            // main. This runs only when the popup returned true for the main flag.
                            RefreshMainLadungstraeger(result.ValueBool);
                            item.Anzahl = result.ValueInteger;
                            item.IstHauptLadungstraeger = result.ValueBool;
                            if (isUserItem) Ladungstraegers.Add(item);
                        }
                    }
                }
                catch (Exception e)
                {
                    ShowError(e.Message);
                }
                finally
                {
                    // Runs on every path, including the early return and errors, so the entry is
                    // empty and focused again for the next scan.
                    UserInput = null;
                    SetFocus?.Invoke(null);
                }
            });
        }

        /// <summary>
        /// The IsBusy guard keeps a second dialog from opening while one is shown; the item is
        /// removed only when the user confirms.
        /// </summary>
        public async Task DeleteItem(LadungstraegerItemViewModel item)
        {
            if (IsBusy) return;
            try
            {
                IsBusy = true;
                var popUp = new ConfirmationPopUpPage(AppResources.ConfirmDeleteLT ?? "")
                {
                    YesColor = (Color)Application.Current.Resources["Error"],
                    YesTextColor = Color.White,
                    YesBorderColor = (Color)Application.Current.Resources["Error"],
                    YesCaption = AppResources.Delete,
                    YesIcon = "\uE872",

                    NoColor = Color.White,
                    NoTextColor = (Color)Application.Current.Resources["BlueDarkest"],
                    NoBorderColor = (Color)Application.Current.Resources["BlueDarkest"],
                    NoIcon = "\uE5C9",
                    NoCaption = AppResources.Cancel
                };

                var result = await new DialogService().ShowConfirmationDialogAsync(popUp);
                if (result) Ladungstraegers.Remove(item);
            }
            finally
            {
                IsBusy = false;
            }
        }

        /// <summary>
        /// Returns null at once if another popup or dialog is busy, so callers must handle null.
        /// </summary>
        public async Task<UserInputPopUpValues> GetUserInputPopUpValues(LadungstraegerItemViewModel item)
        {
            if (IsBusy) return null;
            try
            {
                IsBusy = true;


                int anzahl = 1;
                bool checkbox = false;
                string text = null;
                // Only items already in the list prefill the popup; a new item always shows count
                // 1 with the flag cleared.
                if (Ladungstraegers.Contains(item))
                {
                    anzahl = item.Anzahl;
                    checkbox = item.IstHauptLadungstraeger;
                }

                // The checkbox and its title appear only in position mode, so otherwise the
                // returned flag is the unchanged prefill.
                var checkBoxTitle = LadungstraegerPosition ? AppResources.LadungstraegerFuerVE : "";

                var popUp = new UserInputPopUpPage(AppResources.CaptionLadungstraegerAnzahl)
                {
                    LeftIconVisible = false,
                    AnzahlEntryTitle = AppResources.CaptionLadungstraegerAnzahl,
                    Anzahl = anzahl,
                    AnzahlEntryVisible = true,
                    Checkbox = checkbox,
                    CheckboxEntryVisible = LadungstraegerPosition,
                    CheckboxEntryTitle = checkBoxTitle,
                    Text = text,
                    TextEntryVisible = false,


                };
                await PopupNavigation.Instance.PushAsync(popUp);
                // Waits until the popup produces its values.
                var result = await popUp.GetResult();
                try
                {
                    // Errors while closing are swallowed so the values already entered are still
                    // returned.
                    await PopupNavigation.Instance.PopAllAsync();
                }
                catch (Exception)
                {
                }
                return result;
            }
            finally
            {
                IsBusy = false;
            }
        }

        /// <summary>
        /// With false nothing changes, so non-main updates leave an existing main carrier as it is.
        /// </summary>
        public void RefreshMainLadungstraeger(bool refresh)
        {
            if (refresh)
                Ladungstraegers.Where(a => a.IstHauptLadungstraeger).ForEach(a => a.IstHauptLadungstraeger = false);
        }
    }
}
