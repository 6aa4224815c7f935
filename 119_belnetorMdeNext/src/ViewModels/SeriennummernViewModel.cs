/*
 * Collects serial numbers for one document position until their count matches a target quantity,
 * then hands them back to the caller. It keeps two sources: the captured numbers, held in group 0
 * of ErfasstSeriennummernGroup, and the stock numbers in SeriennummerBestandsGroups. The stock
 * numbers are split into a target group and a further group when target numbers are given.
 * SetModeCommand decides which source ListSource displays. Numbers arrive by typing or scanning
 * into SeriennummerFilter, by tapping a stock entry, or from generated suggestions, and each path
 * runs the builder's validator and events plus ValidateSeriennummer before inserting. Call
 * SetBestandSerien, then SetErfasstSerien, before any command runs, because the commands index
 * group 0 and SetErfasstSerien marks matching stock entries; Submit or Cancel then completes the
 * caller's pending result.
 */
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Linq;
using System.Reflection;
using System.Text.RegularExpressions;
using System.Threading;
using System.Threading.Tasks;
using System.Windows.Input;
using belnetor.Extensions.Data;
using belnetor.Mde.Next.Builders;
using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.Resources;
using belnetor.Mde.Next.Services;
using belnetor.Mde.Next.Views;
using Microsoft.Data.Sqlite;
using MvvmHelpers;
using MvvmHelpers.Commands;
using MvvmHelpers.Interfaces;
using Newtonsoft.Json.Linq;
using Rg.Plugins.Popup.Services;
using Xamarin.Forms;

namespace belnetor.Mde.Next.ViewModels
{
    /// <summary>
    /// Every command is built in the constructor and works on the two group collections, so the Set
    /// methods below must have filled them beforehand.
    /// </summary>
    public class SeriennummernViewModel : MdeBaseViewModel
    {
        private ICommand _submitCommand;
        /// <summary>
        /// Set once by SubmitCommand so that a repeated tap cannot pop the page or complete the
        /// result a second time.
        /// </summary>
        private bool _submitted;
        public ICommand SubmitCommand
        {
            get { return _submitCommand; }
            set { _submitCommand = value; OnPropertyChanged(); }
        }

        public ICommand ItemSelectedCommand { get; set; }
        public ICommand ItemDeleteCommand { get; set; }
        public ICommand FilterCommand { get; set; }
        public ICommand AddSeriennummerCommand { get; set; }
        public ICommand AddSeriennummerNewAutoVorschlagCommand { get; set; }

        /// <summary>
        /// Supplies the validator, the submit and user-input events, and the document type settings
        /// that the add and validation paths consult.
        /// </summary>
        private readonly MdeBelegBuilderBase _mdeBuilder;
        private readonly MdeBelegPosition _mdePos;
        private decimal _sollMenge;

        private IAsyncCommand<SeriennummernMode> _setModeCommand;
        public IAsyncCommand<SeriennummernMode> SetModeCommand
        {
            get { return _setModeCommand; }
            set { _setModeCommand = value; OnPropertyChanged(); }
        }
        private SeriennummernMode _mode;
        public SeriennummernMode Mode
        {
            get => _mode;
            // Raises change notifications only for the properties derived from the mode, not for
            // Mode itself.
            set
            {
                _mode = value;
                OnPropertyChanged(nameof(ListHeaderVisible));
                OnPropertyChanged(nameof(ShowSerien));
                OnPropertyChanged(nameof(ShowLagerbestand));
            }
        }
        private string _seriennummerFilter;
        public string SeriennummerFilter
        {
            get => _seriennummerFilter;
            set { _seriennummerFilter = value; OnPropertyChanged(); }
        }

        /// <summary>
        /// Replaced on every filter run, and the previous instance is cancelled, so only the most
        /// recent delay in FilterCommand ever reaches its continuation.
        /// </summary>
        protected internal CancellationTokenSource throttleCts = new CancellationTokenSource();
        /// <summary>
        /// Rebuilt by SetBestandSerien: group 0 is the target group when target numbers were
        /// passed, otherwise the plain stock group, and FilterCommand depends on that order.
        /// </summary>
        public ObservableRangeCollection<SeriennummernItemsGroup> SeriennummerBestandsGroups { get; set; } = new ObservableRangeCollection<SeriennummernItemsGroup>();

        private bool _showNewSeriennummer = false;
        public bool ShowNewSeriennummer
        {
            get { return _showNewSeriennummer; }
            set { _showNewSeriennummer = value; OnPropertyChanged(); }
        }

        /// <summary>
        /// Holds exactly one group after SetErfasstSerien, and every add, remove and submit path
        /// addresses it as index 0.
        /// </summary>
        public ObservableRangeCollection<SeriennummernItemsGroup> ErfasstSeriennummernGroup { get; set; } = new ObservableRangeCollection<SeriennummernItemsGroup>();
        /// <summary>
        /// Points at one of the two source collections after SetModeCommand has run and stays null
        /// before that.
        /// </summary>
        public ObservableRangeCollection<SeriennummernItemsGroup> Serien2Show { get; set; }
        /// <summary>
        /// The collection the list binds to; SetModeCommand fills it with each source group's Clone
        /// result, and FilterCommand replaces its groups.
        /// </summary>
        public ObservableRangeCollection<SeriennummernItemsGroup> ListSource { get; set; } = new ObservableRangeCollection<SeriennummernItemsGroup>();


        private bool _listHeaderVisible;
        public bool ListHeaderVisible
        {
            get => _listHeaderVisible;
            set
            {
                _listHeaderVisible = value;
                OnPropertyChanged();
            }
        }

        private SeriennummerItemViewModel _selectedObject;
        public SeriennummerItemViewModel SelectedObject
        {
            get { return _selectedObject; }
            // The setter raises no notification, so bindings never see changes made from code.
            set { _selectedObject = value; }
        }

        /// <summary>
        /// Like the other computed properties here, the setter ignores the value and only raises a
        /// notification; assigning anything is how a refresh is triggered.
        /// </summary>
        public bool ShowSerien
        {
            get => Mode == SeriennummernMode.Erfasst;
            set => OnPropertyChanged();
        }
        public bool ShowLagerbestand
        {
            get => Mode != SeriennummernMode.Erfasst;
            set => OnPropertyChanged();
        }
        public ArtikelItem ArtikelItem { get; }
        public MengenCalculator MengenCalculator { get; set; }
        public ArtikelVariantenItem ArtikelVariantItem { get; }
        public int PlatzId { get; }


        public string MengeBezeichnung
        {
            get { return AppResources.CaptionMenge + " (" + ArtikelItem.Basismengeneinheit + ")"; }
        }

        public decimal SollMenge
        {
            get { return _sollMenge; }
            set { _sollMenge = value; OnPropertyChanged(); }
        }

        /// <summary>
        /// Counts all captured entries across groups; with SollMenge 5 and 3 captured it gives 2,
        /// and with 6 captured it gives -1. Assigning any value refreshes this value, Progress and
        /// both colours.
        /// </summary>
        public decimal RestMenge
        {
            get => SollMenge - ErfasstSeriennummernGroup.SelectMany(a => a).Count();
            set
            {
                OnPropertyChanged();
                OnPropertyChanged(nameof(Progress));
                OnPropertyChanged(nameof(SubmitColor));
                OnPropertyChanged(nameof(RestColor));
            }
        }
        public decimal Progress
        {
            // The zero guard avoids division by zero; with 3 captured of 5 it yields 0.6.
            get => SollMenge == 0 ? 0 : (decimal)ErfasstSeriennummernGroup.SelectMany(a => a).Count() / SollMenge;
            set => OnPropertyChanged();
        }
        public bool MdeUserHandModeRight
        {
            // With no user set, the null result never equals 0 or 1, so both hand mode flags are
            // false.
            get => SettingsService.MdeUser?.Handmodus.GetValueOrDefault() == 0;
        }
        public bool MdeUserHandModeLeft
        {
            get => SettingsService.MdeUser?.Handmodus.GetValueOrDefault() == 1;
        }
        public Color SubmitColor
        {
            // The submit colour turns to success only at exactly zero remaining, which matches the
            // guard in SubmitCommand.
            get => RestMenge == 0 ? (Color)Application.Current.Resources["Success"] : (Color)Application.Current.Resources["Gray"];
            set => OnPropertyChanged();
        }
        public Color RestColor
        {
            // Zero remaining gives the success colour, negative (too many captured) gives the
            // error colour, and positive gives the light success colour.
            get => RestMenge == 0 ? (Color)Application.Current.Resources["Success"] : (RestMenge < 0 ? (Color)Application.Current.Resources["Error"] : (Color)Application.Current.Resources["SuccessLight"]);
            set => OnPropertyChanged();
        }


        public SeriennummernViewModel() : base() { }
        /// <summary>
        /// Stores the position context and builds all commands; the lambdas capture mdePos directly
        /// as well as through _mdePos.
        /// </summary>
        public SeriennummernViewModel(INavigation navigation, MdeBelegBuilderBase mdeBuilder, MdeBelegPosition mdePos, ArtikelItem artikel, ArtikelVariantenItem variant, int platzId, decimal sollMenge, bool showListHeaderBestand)
        {
            Navigation = navigation;
            ArtikelItem = artikel;
            ArtikelVariantItem = variant;
            MengenCalculator = new MengenCalculator(ArtikelItem);
            PlatzId = platzId;
            _mdeBuilder = mdeBuilder;
            _mdePos = mdePos;
            SollMenge = sollMenge;
            ListHeaderVisible = showListHeaderBestand;
            // Switches the displayed source, clears the filter text and rebuilds ListSource from
            // the Clone results of the chosen groups. A mode outside the two cases leaves
            // Serien2Show as it was.
            SetModeCommand = new AsyncCommand<SeriennummernMode>(mode =>
                {
                    try
                    {
                        Mode = mode;
                        switch (mode)
                        {
                            case SeriennummernMode.Erfasst:
                                {
                                    Serien2Show = ErfasstSeriennummernGroup; break;
                                }
                            case SeriennummernMode.Bestand:
                                {
                                    Serien2Show = SeriennummerBestandsGroups; break;
                                }
                        }
                        SeriennummerFilter = null;
                        ListSource.Clear();
                        foreach (var item in Serien2Show) ListSource.Add(item.Clone());
                        SelectedObject = null;

                    }
                    catch (Exception exe)
                    {
                        ShowError(exe.Message);
                    }
                    finally
                    {
                        // Runs after an error as well, so input focus always returns to the entry.
                        SetFocus?.Invoke(null);
                    }
                    return Task.CompletedTask;
                });
            // Toggles a tapped stock entry, and only in stock mode. An unselected entry must pass
            // the validator, the submit event and ValidateSeriennummer before it is inserted at
            // the top of the captured group; a selected entry is removed from the captured group
            // instead.
            ItemSelectedCommand = new AsyncCommand(async () =>
            {
                try
                {
                    if (Mode == SeriennummernMode.Bestand && SelectedObject != null)
                    {
                        if (!SelectedObject.Selected)
                        {
                            var input = new SeriennummerItem
                            {
                                Artikelnummer = mdePos.Artikelnummer,
                                AuspraegungId = mdePos.AuspraegungID,
                                Seriennummer = SelectedObject.SeriennummerItem.Seriennummer
                            };

                            // The first failing check returns immediately, leaving the captured
                            // list and all selection flags unchanged.
                            var isValid = await this._mdeBuilder.Validator.Validate(new Tuple<MdeBelegPosition, SeriennummerItem>(mdePos, input));
                            if (isValid)
                            {
                                isValid = await this._mdeBuilder.ValidateEvent(BelegartenSubmitEvents.SubmitSeriennummer, this.SelectedObject.SeriennummerItem.Seriennummer, this._mdePos);
                            }
                            if (!isValid) return;

                            var isOk = await this.ValidateSeriennummer(new List<string> { SelectedObject.SeriennummerItem.Seriennummer });
                            if (!isOk)
                                return;
                            // The captured entry wraps the same SeriennummerItem instance as the
                            // tapped stock entry.
                            this.ErfasstSeriennummernGroup[0].Insert(0,
                            new SeriennummerItemViewModel(this) { SeriennummerItem = this.SelectedObject.SeriennummerItem, Mode = SeriennummernMode.Erfasst });
                            input = null;
                        }
                        else
                        {
                            // Matches with plain string equality, so only an entry with exactly
                            // the same casing is removed.
                            var snEvt = ErfasstSeriennummernGroup[0].FirstOrDefault(a => a.Seriennummer == SelectedObject.Seriennummer);
                            if (snEvt != null) this.ErfasstSeriennummernGroup[0].Remove(snEvt);
                        }

                        // The tapped object comes from ListSource and need not be the same
                        // instance as the entry in SeriennummerBestandsGroups, so the matching
                        // source entry is looked up by number and both get the new flag.
                        var snView = this.SeriennummerBestandsGroups.SelectMany(a => a).FirstOrDefault(a => a.Seriennummer == SelectedObject.Seriennummer);
                        var newSelected = !SelectedObject.Selected;
                        if (snView != null)
                            snView.Selected = newSelected;
                        SelectedObject.Selected = newSelected;
                        // The assigned value is ignored; it only refreshes the remaining quantity,
                        // progress and colours.
                        this.RestMenge = 0;
                    }
                }
                catch (Exception exe)
                {
                    ShowError(exe.Message);
                }
            });
            // Deletes the selected captured entry after confirmation, clears its selection flag in
            // both sources, and then re-runs SetModeCommand so ListSource is rebuilt from the
            // changed captured group.
            ItemDeleteCommand = new AsyncCommand(async () =>
            {
                try
                {
                    if (SelectedObject != null && Mode == SeriennummernMode.Erfasst)
                    {
                        var conformDlg = new ConfirmationPopUpPage(AppResources.ConfirmDeleteSeriennummer)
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
                        // Returning on a declined dialog leaves every list untouched.
                        var isConfirmed = await new DialogService().ShowConfirmationDialogAsync(conformDlg);

                        if (!isConfirmed) return;

                        var sn = SeriennummerBestandsGroups.SelectMany(a => a).FirstOrDefault(a => a.Seriennummer == SelectedObject.Seriennummer);
                        if (sn != null) sn.Selected = false;
                        sn = ErfasstSeriennummernGroup[0].FirstOrDefault(a => a.Seriennummer == SelectedObject.Seriennummer);
                        if (sn != null) sn.Selected = false;
                        ErfasstSeriennummernGroup[0].Remove(sn);
                        ListSource[0].Remove(SelectedObject);
                        OnPropertyChanged(nameof(ErfasstSeriennummernGroup));
                        SetModeCommand?.Execute(SeriennummernMode.Erfasst);
                        RestMenge = 0;
                    }
                }
                catch (Exception exe)
                {
                    ShowError(exe.Message);
                }
            });
            // Applies the filter text to the stock list only in stock mode, debounced by 300 ms:
            // each call cancels the pending delay of the previous one. Typing "A", "AB" and "ABC"
            // within that window rebuilds the list once, for "ABC".
            FilterCommand = new AsyncCommand(async () =>
            {
                try
                {
                    if (Mode == SeriennummernMode.Bestand)
                    {
                        Interlocked.Exchange(ref throttleCts, new CancellationTokenSource()).Cancel();
                        // A cancelled delay skips the continuation because of
                        // OnlyOnRanToCompletion. Awaiting the continuation then throws a
                        // cancellation exception, which the empty catch below absorbs. The
                        // continuation runs on the captured synchronization context, so it updates
                        // the bound list there.
                        await Task.Delay(TimeSpan.FromMilliseconds(300), throttleCts.Token)
                            .ContinueWith(task =>
                            {
                                foreach (var item in ListSource)
                                    item.Clear();

                                // Matching is a case-insensitive substring test through ToUpper,
                                // and blank filter text keeps the whole group.
                                var z = string.IsNullOrWhiteSpace(SeriennummerFilter)
                                            ? SeriennummerBestandsGroups[0]
                                            : SeriennummerBestandsGroups[0].Where(a => a.Seriennummer.ToUpper().Contains(SeriennummerFilter.ToUpper()));

                                if (z.Any())
                                    ListSource[0].AddRange(z);

                                var newListGroup = new SeriennummernItemsGroup(SeriennummerBestandsGroups[0].Key, SeriennummerBestandsGroups[0].Caption);
                                newListGroup.AddRange(z);

                                SeriennummernItemsGroup newListGroupWeitere = null;
                                // A second source group exists only when SetBestandSerien received
                                // target numbers.
                                if (SeriennummerBestandsGroups.Count > 1)
                                {
                                    var z2 = string.IsNullOrWhiteSpace(SeriennummerFilter)
                                                ? SeriennummerBestandsGroups[1]
                                                : SeriennummerBestandsGroups[1].Where(a => a.Seriennummer.ToUpper().Contains(SeriennummerFilter.ToUpper()));

                                    if (z2.Any())
                                        ListSource[1].AddRange(z2);

                                    newListGroupWeitere = new SeriennummernItemsGroup(SeriennummerBestandsGroups[1].Key, SeriennummerBestandsGroups[1].Caption);
                                    newListGroupWeitere.AddRange(z2);
                                }

                                // The displayed list ends up holding only the freshly built
                                // groups, keeping their original keys and captions.
                                ListSource.Clear();
                                ListSource.Add(newListGroup);
                                if (newListGroupWeitere != null) ListSource.Add(newListGroupWeitere);
                            }
                           , System.Threading.CancellationToken.None
                           , TaskContinuationOptions.OnlyOnRanToCompletion
                           , TaskScheduler.FromCurrentSynchronizationContext());
                    }
                }
                catch (Exception)
                {
                }
            });
            // Generates suggestions, joins them with ";" into the filter text and runs
            // AddSeriennummerCommand. Each suggestion therefore passes the same validation,
            // splitting and insertion as typed input.
            AddSeriennummerNewAutoVorschlagCommand = new AsyncCommand(async () =>
            {
                try
                {
                    {
                        var snItems = await AddSeriennummerNewAutoVorschlag();

                        if (snItems != null && snItems.Any())
                        {
                            SeriennummerFilter = string.Join(";", snItems);
                            AddSeriennummerCommand.Execute(null);
                            snItems = null;
                        }
                    }
                }
                catch (Exception exe)
                {
                    ShowError(exe.Message);
                }
                finally
                {
                    SetFocus?.Invoke(null);
                }
            });
            // Turns the filter text into one or more captured numbers through this chain:
            // validator, user-input event, barcode parsing, splitting, duplicate and stock check,
            // submit event, then insertion. Any failing step ends the command, and the validator
            // and barcode steps also clear the text.
            AddSeriennummerCommand = new AsyncCommand(async () =>

            {
                try
                {
                    if (string.IsNullOrEmpty(SeriennummerFilter))
                        return;

                    var input = new SeriennummerItem
                    {
                        Artikelnummer = mdePos.Artikelnummer,
                        AuspraegungId = mdePos.AuspraegungID,
                        Seriennummer = SeriennummerFilter
                    };

                    // The validator sees the raw text before any event or barcode step has altered
                    // it.
                    var isValid = await this._mdeBuilder.Validator.Validate(new Tuple<MdeBelegPosition, SeriennummerItem>(mdePos, input));
                    if (!isValid)
                    {
                        SeriennummerFilter = null; return;
                    }
                    // A non-blank serial number in the event's answer replaces the entered text.
                    var belegartenEvent = await this._mdeBuilder.ProcessUserInputEvent(BelegartenUserInputEvents.UserInputSeriennummer, SeriennummerFilter, mdePos);
                    if (belegartenEvent != null && !string.IsNullOrWhiteSpace(belegartenEvent.Seriennummer))
                    {
                        SeriennummerFilter = belegartenEvent.Seriennummer;
                    }
                    // The parser takes a document type setting read from the builder. When the
                    // barcode yields a position, an article number that differs from the
                    // position's initial input (ignoring case) rejects the scan; otherwise the
                    // text becomes the barcode's serial number.
                    var barCodeScannPos = BarCodeParser.Parse(SeriennummerFilter.Trim(), this._mdeBuilder.MdeBelegart.GetProperty<string>(10103)).GetBarcodeScannPosition();
                    if (barCodeScannPos != null)
                    {
                        if (!string.IsNullOrWhiteSpace(barCodeScannPos.Artikelnummer) && !string.IsNullOrWhiteSpace(this._mdePos.InitialUserInput) && !barCodeScannPos.Artikelnummer.Equals(this._mdePos.InitialUserInput, StringComparison.OrdinalIgnoreCase))
                        {
                            ShowError(AppResources.ArtikelNotEqualExpected);
                            SeriennummerFilter = null;
                            // Called without a null check, unlike the other focus calls.
                            SetFocus.Invoke(null);
                            return;
                        }
                        SeriennummerFilter = barCodeScannPos.Seriennummer;
                    }

                    // Splits on ";" first, then on the second separator character, then on the
                    // third multi-character sequence after replacing it with a comma and removing
                    // two characters. Otherwise the whole text is one number. Blank pieces are
                    // dropped, so "A1;;A2" yields A1 and A2, and pieces are not trimmed.
                    List<string> newSNs = new List<string>();
                    if (SeriennummerFilter.Contains(";"))
                        newSNs.AddRange(SeriennummerFilter.Split(';').Where(a => !string.IsNullOrWhiteSpace(a)));
                    else
                        if (SeriennummerFilter.Trim().Contains("，"))
                        newSNs.AddRange(SeriennummerFilter.Split('，').Where(a => !string.IsNullOrWhiteSpace(a)));
                    else
                        if (SeriennummerFilter.Trim().Contains("ï¼"))
                        newSNs.AddRange(SeriennummerFilter.Replace("ï¼", ",").Split(',').Where(a => !string.IsNullOrWhiteSpace(a))
                            .Select(a => a.Replace("Â", "").Replace("\u008C", "")));
                    else
                        newSNs.AddRange(new string[] { SeriennummerFilter });

                    var isOk = await this.ValidateSeriennummer(newSNs);
                    if (!isOk)
                        return;

                    // The submit event receives the whole trimmed text, not each split number.
                    var isValid2 = await this._mdeBuilder.ValidateEvent(BelegartenSubmitEvents.SubmitSeriennummer, $"{SeriennummerFilter.Trim()}", mdePos);
                    if (!isValid2) { return; }

                    // Each number is inserted at index 0, so the order is reversed: A1 then A2
                    // leaves A2 on top. In captured mode the entry also goes into ListSource,
                    // which is not rebuilt here, and the stock entry is matched ignoring case.
                    foreach (var sn in newSNs)
                    {
                        var snItem = new SeriennummerItemViewModel(this)
                        {
                            SeriennummerItem = new SeriennummerItem { Artikelnummer = mdePos.Artikelnummer, AuspraegungId = mdePos.AuspraegungID, Seriennummer = sn },
                            Mode = SeriennummernMode.Erfasst
                        };
                        this.ErfasstSeriennummernGroup[0].Insert(0, snItem);
                        if (Mode == SeriennummernMode.Erfasst) ListSource[0].Insert(0, snItem);

                        var snView = this.SeriennummerBestandsGroups.SelectMany(a => a).FirstOrDefault(a => a.Seriennummer.ToLower() == snItem.Seriennummer.ToLower());
                        if (snView != null)
                            snView.Selected = true;
                    }
                    SeriennummerFilter = null;
                    RestMenge = 0;

                    input = null;
                    belegartenEvent = null;
                    barCodeScannPos = null;
                    newSNs = null;
                }
                catch (Exception exe)
                {
                    ShowError(exe.Message);
                }
                finally
                {
                    SetFocus?.Invoke(null);
                }

            });

            // Submits only when the captured count equals SollMenge exactly. It maps group 0 of
            // the captured list to reference records holding just the serial number.
            SubmitCommand = new AsyncCommand(async () =>
            {
                if (RestMenge != 0) return;
                try
                {
                    var newSNs = new List<MdeBelegPositionReferenzSn>();
                    newSNs.AddRange(ErfasstSeriennummernGroup[0].Select(a => new MdeBelegPositionReferenzSn { Seriennummer = a.Seriennummer }));

                    // The page is popped first, then the result is delivered through the
                    // completion source; a second submit is ignored.
                    if (_submitted) return;
                    _submitted = true;
                    await Navigation.PopAsync();
                    _taskCompletionSource.SetResult(newSNs);
                }
                catch (Exception exe)
                {
                    ShowError(exe.Message);
                }
            });

            ListHeaderVisible = showListHeaderBestand;
        }

        /// <summary>
        /// Asks for confirmation only when a captured number, compared ignoring case, is missing
        /// from the list given to SetErfasstSerien. The result becomes the negation of the dialog's
        /// answer, and null is delivered to the caller only when that result is true.
        /// </summary>
        public virtual async Task<bool> Cancel()
        {
            var res = true;
            if (!ErfasstSeriennummernGroup.SelectMany(a => a).All(_ => _serienNrn.Any(s => s.Seriennummer.ToLower() == _.Seriennummer.ToLower())))
                res = !await new DialogService().ShowConfirmationDialogAsync($"{AppResources.CaptionChangesNotSaved}\n{AppResources.ConfirmationContinue}");

            if (res)
                _taskCompletionSource.SetResult(null);
            return res;
        }
        /// <summary>
        /// Builds a list of suggested numbers, returning null when busy, cancelled or empty. A
        /// non-blank answer from the before-open event that differs from the preset text (ignoring
        /// case) is returned as the single entry without any popup. Otherwise a popup asks for
        /// count and text, and GenerateSuggestions expands them.
        /// </summary>
        public async Task<List<string>> AddSeriennummerNewAutoVorschlag()
        {
            try
            {
                // The IsBusy flag stops a second run while the popup is open; the finally block
                // below resets it on every exit path.
                if (IsBusy) return null;
                IsBusy = true;

                // Automatic mode is on when the user field is nonzero; with no ArtikelItem the
                // comparison is null != 0, which is also true.
                var seriennummernAuto = _mdePos.ArtikelItem?.UserDefinedFields["USER_SeriennummerRegel"].GetValue<int>().GetValueOrDefault() != 0;
                // The count is the remaining quantity truncated to int and floored at 0, so -2
                // becomes 0.
                var anzahl = (int)RestMenge;
                if (anzahl < 0) anzahl = 0;
                // With the resource text written as W, a remaining count of 2 presets "<W#1", and
                // a count of 0 presets "<W#". Off automatic mode the preset is empty.
                var text = seriennummernAuto ? $"<{AppResources.Automatisch}#" + (anzahl > 0 ? "1" : "") : "";
                var req = _mdeBuilder._belegartenEventsService.GetRequest(_mdeBuilder, _mdePos);
                req.EventName = $"{BelegartenUserInputEvents.BeforeOpenSeriennummernNewForm}";
                req.Seriennummer = text;

                var ans = await _mdeBuilder.ProcessInitFieldEvent(req);
                if (ans != null && !string.IsNullOrWhiteSpace(ans.Seriennummer) && !string.Equals(text, ans.Seriennummer, StringComparison.OrdinalIgnoreCase)) return new List<string> { ans.Seriennummer };

                var popUp = new UserInputPopUpPage(AppResources.CaptionSeriennummernAutovorschlag)
                {
                    AnzahlEntryTitle = AppResources.CaptionAnzahl,
                    Anzahl = anzahl,
                    AnzahlEntryVisible = true,
                    TextEntryTitle = AppResources.CaptionVorschlag,
                    Text = text,
                    TextEntryVisible = true,
                    CheckboxEntryVisible = false
                };
                await PopupNavigation.Instance.PushAsync(popUp);

                var result = await popUp.GetResult();
                try
                {
                    // Errors while closing popups are ignored so the entered result is still
                    // processed.
                    await PopupNavigation.Instance.PopAllAsync();
                }
                catch (Exception)
                {

                }
                if (result == null || string.IsNullOrWhiteSpace(result.ValueString))
                    return null;

                // Both captured and stock numbers are passed as existing values, so no suggestion
                // repeats either list, ignoring case.
                return GenerateSuggestions(result.ValueString, ErfasstSeriennummernGroup.SelectMany(a => a).Select(a => a.Seriennummer).Union(SeriennummerBestandsGroups.SelectMany(a => a).Select(a => a.Seriennummer)), result.ValueInteger);
            }
            finally
            {
                IsBusy = false;
            }
        }

        /// <summary>
        /// Generiert Seriennummern-Vorschläge anhand eingabe string 
        /// Wenn am Ende eine Zahl steht wird diese inkrementiert.Der Startwert ist mit Nullen aufgefüllt.
        /// ansonsten wird die Eingabe mit der laufenden Nummer verbunden.
        /// </summary>
        public static List<string> GenerateSuggestions(
            string input,
            IEnumerable<string> existingValues,
            int count)
        {
            // Blank input or a non-positive count yields null rather than an empty list.
            if (string.IsNullOrWhiteSpace(input) || count <= 0)
                return null;

            // The existing numbers are compared ignoring case, and a null sequence counts as
            // empty.
            var existing = new HashSet<string>(
                existingValues ?? Enumerable.Empty<string>(),
                StringComparer.OrdinalIgnoreCase);

            var result = new List<string>();

            // The lazy prefix and greedy trailing digits split "SN0098" into "SN" and "0098". A
            // run of digits beyond int range makes int.Parse throw.
            var match = System.Text.RegularExpressions.Regex.Match(input, @"^(.*?)(\d+)$");

            if (match.Success)
            {
                string prefix = match.Groups[1].Value;
                string numberStr = match.Groups[2].Value;
                int startNumber = int.Parse(numberStr);
                int padding = numberStr.Length;

                // Numbers already present are skipped until count new ones are found. With
                // "SN0098", count 3 and existing SN0099, the result is SN0098, SN0100, SN0101.
                // PadLeft never shortens, so 9999 is followed by 10000.
                while (result.Count < count)
                {
                    string candidate = prefix + startNumber.ToString().PadLeft(padding, '0');

                    // A candidate with the automatic marker gets a closing ">", so "<W#1" becomes
                    // "<W#1>".
                    if (candidate.StartsWith($"<{AppResources.Automatisch}#"))
                        candidate = candidate + ">";

                    if (!existing.Contains(candidate))
                        result.Add(candidate);

                    startNumber++;
                }
            }
            else
            {
                // Without trailing digits the input itself comes first, then a counter is
                // appended: "BOX" with count 3 gives BOX, BOX1, BOX2, and if BOX exists, BOX1,
                // BOX2, BOX3.
                if (!existing.Contains(input))
                    result.Add(input);

                int counter = 1;
                while (result.Count < count)
                {
                    string candidate = input + counter.ToString();

                    if (!existing.Contains(candidate))
                        result.Add(candidate);

                    counter++;
                }
            }

            return result;
        }

        /// <summary>
        /// Stores the initial list for the comparison in Cancel and replaces the captured
        /// collection with a single group. It then marks matching stock entries, ignoring case, as
        /// selected, which only works when SetBestandSerien ran before.
        /// </summary>
        public void SetErfasstSerien(IEnumerable<SeriennummerItem> serienNrn)
        {
            _serienNrn = serienNrn;
            ErfasstSeriennummernGroup = new ObservableRangeCollection<SeriennummernItemsGroup>();
            var grp = new SeriennummernItemsGroup("erfasst", string.Empty);
            grp.AddRange(serienNrn.Select(a => new SeriennummerItemViewModel(this) { SeriennummerItem = a, Mode = SeriennummernMode.Erfasst })
                , NotifyCollectionChangedAction.Add);
            foreach (var sn in serienNrn)
            {
                var selected = this.SeriennummerBestandsGroups.SelectMany(a => a).FirstOrDefault(a => a.Seriennummer.ToLower() == sn.Seriennummer.ToLower());
                if (selected != null) selected.Selected = true;
            }
            ErfasstSeriennummernGroup.Add(grp);
        }
        private IEnumerable<SeriennummerItem> _serienNrn;
        /// <summary>
        /// Builds the stock groups. Given target numbers, a target group comes first and flags each
        /// target number missing from stock; stock numbers not among the targets go into the second
        /// group. Stock A, B, C with targets B, D gives targets B and D (flagged) and stock A and
        /// C.
        /// </summary>
        public void SetBestandSerien(IEnumerable<SeriennummerItem> serienNrn, IEnumerable<SeriennummerItem> sollSerien)
        {
            SeriennummerBestandsGroups = new ObservableRangeCollection<SeriennummernItemsGroup>();
            var bestSerien = serienNrn;

            if (sollSerien != null)
            {
                // The filter is evaluated lazily, when AddRange enumerates it below.
                bestSerien = serienNrn.Where(a => !sollSerien.Any(s => a.Seriennummer.ToLower() == s.Seriennummer.ToLower()));
                var bestSoll = new SeriennummernItemsGroup("Soll", AppResources.CaptionSollSeriennummern);
                bestSoll.AddRange(sollSerien.Select(a => new SeriennummerItemViewModel(this)
                {
                    SeriennummerItem = a,
                    Mode = SeriennummernMode.Bestand,
                    NotInBestandWarning = !serienNrn.Any(s => s.Seriennummer.ToLower() == a.Seriennummer.ToLower())
                })
                , NotifyCollectionChangedAction.Add);
                this.SeriennummerBestandsGroups.Add(bestSoll);
            }
            var bestWeitereSerien = new SeriennummernItemsGroup("Bestand", AppResources.CaptionSollSeriennummernWeitere);
            bestWeitereSerien.AddRange(bestSerien.Select(a => new SeriennummerItemViewModel(this) { SeriennummerItem = a, Mode = SeriennummernMode.Bestand })
                , NotifyCollectionChangedAction.Add);

            this.SeriennummerBestandsGroups.Add(bestWeitereSerien);
        }
        /// <summary>
        /// Returns false, after showing a message and clearing the filter text, at the first
        /// failing number. A number already captured fails, by exact match through Intersect.
        /// Offline, that is the only check.
        /// </summary>
        private async Task<bool> ValidateSeriennummer(List<string> serienNummern)
        {
            IEnumerable<string> serienNrErfasst =
                                        serienNummern.Intersect(ErfasstSeriennummernGroup[0].Select(a => a.Seriennummer));

            if (serienNrErfasst.Any())
            {
                ShowInfo(string.Format(AppResources.ErrorSeriennummerExists, string.Join(", ", serienNrErfasst)));
                SeriennummerFilter = null;
                return false;
            }
            if (!SettingsService.Online)
                return true;

            // The stock checks run only when the position's Nachweispflicht is 3.
            if (_mdePos.Nachweispflicht == 3)
            {
                foreach (var sn in serienNummern)
                {

                    // For a non-inventory document type with Bestandswirkung 1, a number found in
                    // the local stock list or reported by the service is rejected. The service is
                    // asked only when the local list has no match.
                    if (!this._mdeBuilder.MdeBelegart.IstInventurBool && this._mdeBuilder.MdeBelegart.Bestandswirkung == 1)
                    {

                        bool snInBestand = this.SeriennummerBestandsGroups.SelectMany(a => a).Any(a => a.Seriennummer.ToUpper() == sn.ToUpper());
                        if (!snInBestand)
                            snInBestand = await new SeriennummerService(Navigation).SeriennummerInBestand(this.ArtikelItem.Artikelnummer, this.ArtikelVariantItem.AuspraegungID, sn);
                        if (snInBestand)
                        {
                            ShowInfo(string.Format(AppResources.ErrorSeriennummerInBestand, sn));
                            SeriennummerFilter = null;
                            return false;
                        }
                    }

                    // For any other Bestandswirkung, a number missing from the local stock list
                    // (ignoring case) is rejected; no service call is made here.
                    if (_mdeBuilder.MdeBelegart.Bestandswirkung != 1 && !this.SeriennummerBestandsGroups.SelectMany(a => a).Any(a => a.Seriennummer.ToUpper() == sn.ToUpper()))
                    {
                        ShowInfo(string.Format(AppResources.ErrorSeriennummerNotnBestand, sn));

                        SeriennummerFilter = null;
                        return false;
                    }
                }
            }
            return true;
        }
    }
}
