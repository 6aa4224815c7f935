/*
 * Backs a page where packages (colli) for one document position reference are captured, listed,
 * split and deleted, and then handed back to the caller. The constructor loads the reference's
 * existing packages, filtered by capture mode, into Collies. SubmitUserInputCommand runs each
 * input through the builder's user-input event, the HandleUserInput delegate and the submit
 * validation before it inserts a package at the top. SplitItem and DeleteItem change the list
 * under the IsBusy guard, and after each change the list is renumbered and RestMenge is notified.
 * SubmitCommand completes the pending task with the final list and leaves the page.
 */
using belnetor.Mde.Next.Builders;
using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.Resources;
using belnetor.Mde.Next.Services;
using belnetor.Mde.Next.Views;
using MvvmHelpers;
using MvvmHelpers.Commands;
using Rg.Plugins.Popup.Services;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Collections.Specialized;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Input;
using Xamarin.Forms;

namespace belnetor.Mde.Next.ViewModels
{
    public class ErfassungColliListViewModel : MdeBaseViewModel
    {
        /// <summary>
        /// Set by the first SubmitCommand run, so the completion source is only resolved once.
        /// </summary>
        private bool _submitted;
        readonly MengenCalculatorColli _colliCalculator;
        public IEnumerable<ChargeBestandItem> ChargenBestaende { get; private set; }
        public IEnumerable<SeriennummerItem> Seriennummern { get; private set; }
        public Dictionary<string, ChargeBestandItem> CheckedChargen { get; set; }
        public HashSet<string> CheckedSeriennummern { get; set; }

        string _userInput;
        public string UserInput
        {
            get => _userInput;
            set
            {
                _userInput = value;
                OnPropertyChanged();
            }
        }

        string _chargenummer;
        public string Chargenummer
        {
            get => _chargenummer;
            set
            {
                _chargenummer = value;
                OnPropertyChanged();
            }
        }

        string _seriennummer;
        public string Seriennummer
        {
            get => _seriennummer;
            set
            {
                _seriennummer = value;
                OnPropertyChanged();
            }
        }

        /// <summary>
        /// Uses the Success color only when RestMenge equals zero. A null RestMenge does not equal
        /// zero, so it falls back to SuccessLight.
        /// </summary>
        public Color RestColor
        {
            get => RestMenge == default(decimal)
                ? (Color)Application.Current.Resources["Success"]
                : (Color)Application.Current.Resources["SuccessLight"];
            // Setters on these computed properties ignore the value and only raise change
            // notification, so a binding can be told to re-read the getter.
            set => OnPropertyChanged();
        }

        public Color SubmitColor
        {
            get => (Color)Application.Current.Resources["Success"];
            set => OnPropertyChanged();
        }

        public ICommand SubmitUserInputCommand { get; set; }
        public Func<string, Task<MdeBelegPositionReferenzColli>> HandleUserInput { get; set; }

        decimal? _mengeBasisRequired;
        public decimal? MengeBasisRequired
        {
            get => _mengeBasisRequired;
            set
            {
                _mengeBasisRequired = value;
                OnPropertyChanged();
            }
        }

        /// <summary>
        /// Returns null unless the reference, its parent and the parent's target position all
        /// exist. Otherwise it lets the colli calculator derive the rest from MengeBasisRequired
        /// and the packages currently listed.
        /// </summary>
        public decimal? RestMenge
        {
            get
            {
                if (MdePositionReferenz == null)
                    return null;
                if (MdePositionReferenz.Parent == null)
                    return null;
                if (MdePositionReferenz.Parent.SollBelegPosition == null)
                    return null;
                var restMenge = _colliCalculator.GetRestMenge(MengeBasisRequired, MdePositionReferenz, Collies.Select(a => a.MdeColli).ToList());
                if (!restMenge.HasValue)
                    return null;
                return restMenge;
            }
            set => OnPropertyChanged();
        }

        public bool RestMengeVisible
        {
            get => RestMenge.HasValue;
            set => OnPropertyChanged();
        }

        /// <summary>
        /// Counts packages still expected. The target rest quantity is truncated to int. If the
        /// parent position is already part of the flattened document, its own Menge is added back.
        /// Packages of other batches on the reference are subtracted, together with the listed
        /// ones. Example: rest 10 with parent Menge 4 gives 14, and 3 listed plus 2 of another
        /// batch leaves 9.
        /// </summary>
        public int? RestAnzahl
        {
            get
            {
                if (MdePositionReferenz.Parent.SollBelegPosition == null)
                    return null;

                int? sollMenge = (int?)MdePositionReferenz.Parent.SollBelegPosition.RestMenge;
                if (MdeBuilder.MdeBeleg.PositionenFlattern().Contains(MdePositionReferenz.Parent))
                {
                    sollMenge += (int)MdePositionReferenz.Parent.Menge.GetValueOrDefault();
                }
                // A null target rest also ends here, because GetValueOrDefault turns it into 0.
                if (sollMenge.GetValueOrDefault() == 0)
                    return 0;

                int mengeRequired = 0;
                // Batch names are compared case-insensitively by lowering both sides.
                if (!string.IsNullOrWhiteSpace(_chargenummer))
                    mengeRequired = MdePositionReferenz.Collies.Count(a => a.Charge.ToLower() != _chargenummer.ToLower());

                return sollMenge - Collies.Count - mengeRequired;
            }
            set => OnPropertyChanged();
        }

        public bool RestAnzahlVisible
        {
            get => RestAnzahl.HasValue;
            set => OnPropertyChanged();
        }

        /// <summary>
        /// Handmodus 0 means the right hand and 1 means the left. With no user set, both properties
        /// are false.
        /// </summary>
        public bool MdeUserHandModeRight => SettingsService.MdeUser?.Handmodus == 0;

        public bool MdeUserHandModeLeft => SettingsService.MdeUser?.Handmodus == 1;

        public MdeBelegBuilderBase MdeBuilder { get; private set; }
        public MdeBelegPositionReferenz MdePositionReferenz { get; set; }
        public ErfassungColliViewModel SelectedObject { get; set; }

        /// <summary>
        /// Defaults to UnlimitedSelf. Only the constructor with arguments changes it.
        /// </summary>
        public CollieErfassungMode ErfassungMode { get; private set; } = CollieErfassungMode.UnlimitedSelf;
        public ObservableRangeCollection<ErfassungColliViewModel> Collies { get; set; } = new ObservableRangeCollection<ErfassungColliViewModel>();

        public ICommand DeleteItemCommand { get; set; }
        public ICommand SubmitCommand { get; set; }

        public ErfassungColliListViewModel()
        {

        }

        public ErfassungColliListViewModel(
            INavigation nav, MdeBelegBuilderBase mdeBuilder, MdeBelegPositionReferenz posRef,
            CollieErfassungMode erfassungMode, MengenCalculatorColli calculator,
            string charge = null, string serienNr = null) : base(nav)
        {
            MdeBuilder = mdeBuilder;
            MdePositionReferenz = posRef;
            Chargenummer = charge;
            Seriennummer = serienNr;
            ErfassungMode = erfassungMode;
            _colliCalculator = calculator;

            // In Charge or Seriennummer mode, only packages whose batch or serial number matches
            // the passed value (ignoring case) are shown. In that mode the matching argument must
            // be non-null, because ToLower is called on it.
            if (posRef.Collies.Any())
            {
                if (ErfassungMode == CollieErfassungMode.Charge)
                {
                    Collies.AddRange(
                        posRef.Collies
                              .Where(a => a.Charge.ToLower() == charge.ToLower())
                              .Select(a => new ErfassungColliViewModel { Parent = this, MdeColli = a }),
                        NotifyCollectionChangedAction.Add);
                }
                else if (ErfassungMode == CollieErfassungMode.Seriennummer)
                {
                    Collies.AddRange(
                        posRef.Collies
                              .Where(a => a.Seriennummer.ToLower() == serienNr.ToLower())
                              .Select(a => new ErfassungColliViewModel { Parent = this, MdeColli = a }),
                        NotifyCollectionChangedAction.Add);
                }
                else
                {
                    Collies.AddRange(
                        posRef.Collies
                              .Select(a => new ErfassungColliViewModel { Parent = this, MdeColli = a }),
                        NotifyCollectionChangedAction.Add);
                }
            }

            // The input first goes to the builder's user-input event. A response carrying a weight
            // replaces the typed text with that weight before the text is passed to GetWaageInput.
            SubmitUserInputCommand = new Command(async () =>
            {
                try
                {
                    var uirequest = MdeBuilder._belegartenEventsService.GetRequest(MdeBuilder, MdePositionReferenz.Parent);
                    uirequest.EventName = $"{BelegartenUserInputEvents.UserInputColli}";
                    uirequest.Input = UserInput;
                    var response = await MdeBuilder.ProcessUserInputEvent(uirequest);
                    if (response != null)
                    {
                        if (response.ColliGewicht.HasValue)
                        {
                            UserInput = response.ColliGewicht.Value.ToString();
                        }
                    }

                    UserInput = await GetWaageInput(UserInput, 0);
                    // A blank result stops here. The finally block still clears the input and
                    // resets focus.
                    if (string.IsNullOrWhiteSpace(UserInput))
                        return;

                    BarCodeParser.Parse(UserInput, MdeBuilder.MdeBelegart.GetProperty<string>(10103));

                    // Without a HandleUserInput delegate, or when it returns null, no package is
                    // added.
                    var colli = HandleUserInput == null ? null : await HandleUserInput.Invoke(UserInput);
                    if (colli != null)
                    {
                        var request = MdeBuilder._belegartenEventsService.GetRequest(BelegartenSubmitEvents.SubmitColli, MdeBuilder, MdePositionReferenz.Parent);
                        request.Input = UserInput;
                        request.Charge = colli.Charge;
                        request.Seriennummer = colli.Seriennummer;
                        request.ColliGewicht = colli.Menge;
                        // If the submit event fails validation, the package is dropped without
                        // being listed.
                        if (!await MdeBuilder.ValidateEvent(request))
                            return;

                        // fix: 22.08.2023, Kollienmenge auf 3 Nachkommastellen runden (bei der Ermittlung des Mittelwertes bleibt sonst ein Rest)
                        colli.Menge = Math.Round(colli.Menge.GetValueOrDefault(), 3);

                        // New packages go to the top of the list, so after renumbering the newest
                        // carries the highest ID.
                        Collies.Insert(0, new ErfassungColliViewModel()
                        {
                            MdeColli = colli,
                            Parent = this
                        });
                        RenumberCollies(Collies);
                        OnPropertyChanged(nameof(RestMenge));
                    }
                }
                catch (Exception ex)
                {
                    // Any failure in the chain is shown to the user instead of being thrown out of
                    // the command.
                    ShowError(ex.Message);
                }
                finally
                {
                    UserInput = null;
                    SetFocus?.Invoke(null);
                }
            });

            SubmitCommand = new AsyncCommand(async () =>
            {
                // This completes the caller's awaited task with the current package list before
                // leaving the page; a second submit is ignored.
                if (_submitted) return;
                _submitted = true;
                // Select is deferred, so the caller reads Collies as it is when it enumerates the
                // result.
                _taskCompletionSource.SetResult(Collies.Select(a => a.MdeColli));
                await Navigation.PopAsync();
            });
        }

        /// <summary>
        /// Assigns ReferenzColliID in descending order from the list length. For three packages,
        /// index 0 gets 3 and index 2 gets 1. It also clears each Number.
        /// </summary>
        private void RenumberCollies(ObservableCollection<ErfassungColliViewModel> collies)
        {
            var count = collies.Count();
            for (int index = 0; index < count; index++)
            {
                collies[index].MdeColli.ReferenzColliID = count - index;
                collies[index].Number = "";
            }
        }

        /// <summary>
        /// Replaces one package with the number of clones the user enters. Each clone gets the
        /// quantity divided by that number, rounded to 3 decimals. The last clone takes the
        /// remainder, so the total is unchanged.
        /// </summary>
        public async Task SplitItem(ErfassungColliViewModel item)
        {
            // The busy flag keeps a second split or delete from starting while a popup is
            // open. The finally block clears it once this operation ends.
            if (IsBusy)
                return;
            IsBusy = true;
            try
            {

                UserInputPopUpPage popUp = new UserInputPopUpPage(AppResources.CaptionColliAnzahlSplit)
                {
                    AnzahlEntryTitle = AppResources.CaptionColliAnzahl,
                    AnzahlEntryVisible = true,
                    TextEntryVisible = false,
                    CheckboxEntryVisible = false
                };
                await PopupNavigation.Instance.PushAsync(popUp);
                var result = await popUp.GetResult();

                // Errors from closing the popups are swallowed so that the split can still
                // proceed.
                try { await PopupNavigation.Instance.PopAllAsync(); } catch (Exception) { }

                // Zero or a negative count leaves the list untouched.
                if (result.ValueInteger > 0)
                {
                    var index = Collies.IndexOf(item);
                    // Example: Menge 10 split 3 ways gives 3.333 each. The last clone gets 10
                    // minus 2 × 3.333, which is 3.334.
                    decimal newMenge = Math.Round(item.MdeColli.Menge.GetValueOrDefault() / result.ValueInteger, 3);
                    Collies.Remove(item);
                    for (int i = 0; i < result.ValueInteger; i++)
                    {
                        var mcolli = item.MdeColli.Clone();
                        mcolli.Menge = newMenge;
                        if (i == result.ValueInteger - 1)
                            mcolli.Menge = item.MdeColli.Menge.GetValueOrDefault() - i * newMenge;
                        // Every clone is inserted at the original index, so later clones push
                        // earlier ones down. The remainder clone ends up first, at the removed
                        // item's position.
                        Collies.Insert(index, new ErfassungColliViewModel()
                        {
                            MdeColli = mcolli,
                            Parent = this
                        });
                    }
                    OnPropertyChanged(nameof(RestMenge));

                    RenumberCollies(Collies);
                }
            }
            finally
            {
                IsBusy = false;
            }
        }

        /// <summary>
        /// Removes a package only after the user confirms in the dialog. It then recomputes
        /// RestMenge and renumbers the remaining packages.
        /// </summary>
        public async Task DeleteItem(ErfassungColliViewModel item)
        {
            if (IsBusy)
                return;
            IsBusy = true;
            try
            {

                // A null confirmation text is replaced with an empty string before the popup is
                // built.
                ConfirmationPopUpPage popUp = new ConfirmationPopUpPage(AppResources.ConfirmDeleteColli ?? "")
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
                DialogService dialogService = new DialogService();
                if (await dialogService.ShowConfirmationDialogAsync(popUp))
                {
                    // After removal the remaining IDs are reassigned, so they stay contiguous from
                    // the list length down to 1.
                    Collies.Remove(item);
                    OnPropertyChanged(nameof(RestMenge));
                    RenumberCollies(Collies);
                }
            }
            finally
            {
                IsBusy = false;
            }
        }
    }
}
