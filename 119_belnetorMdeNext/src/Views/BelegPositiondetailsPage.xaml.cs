/*
 * Shows the details of one document position as a tabbed page and hands the edited memo and user
 * fields back to the caller. The constructor builds the tab set from a semicolon list, so each tab
 * appears only when its article, online and inventory conditions hold. The stock tabs fill their
 * view models from dictionaries that load on first use. InitUserFieldsMdeBelegPosition should be
 * awaited before the submit command runs, because the command reads UserFields2Show. Submitting
 * validates the user fields, pops the page and then completes ClosedTask, which callers await for
 * the result.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Input;
using belnetor.Extensions.Data;
using belnetor.Mde.Next.Builders;
using belnetor.Mde.Next.Controls;
using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.Data.Services;
using belnetor.Mde.Next.DataProviders;
using belnetor.Mde.Next.Services;
using belnetor.Mde.Next.ViewModels;
using MvvmHelpers.Commands;
using MvvmHelpers.Interfaces;
using Xamarin.Forms;
using Xamarin.Forms.Internals;
using Xamarin.Forms.Xaml;

namespace belnetor.Mde.Next.Views
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class BelegPositiondetailsPage : TabbedPage
    {
        /// <summary>
        /// Stock entries for InitLagerbestand, loaded only when the field is still null, then
        /// reused on later calls.
        /// </summary>
        private Dictionary<string, ArtikelBestandItem> _artikelBestand;
        private Dictionary<string, PalettenBestandItem> _palettenBestand;
        private Dictionary<string, PalettenBestandItem> _palettenBestandVater;
        /// <summary>
        /// Batch stock for InitDataAeltestesMhd, loaded only while the field is null.
        /// </summary>
        private Dictionary<string, ArtikelBestandItem> _chargenBestand;
        /// <summary>
        /// Serial number stock for InitDataAeltesteSerienNr, loaded only while the field is null.
        /// </summary>
        private Dictionary<string, ArtikelBestandItem> _serienNrBestand;

        private IEnumerable<ArtikelPicturetem> _pictures;
        /// <summary>
        /// Set once the submit command gets past validation, so a second run can't pop the page or
        /// set the result again.
        /// </summary>
        private bool _submitted = false;

        /// <summary>
        /// Kept in a field because the SubmitLagerplatzCommand lambda reads its list when it runs,
        /// not when it is built.
        /// </summary>
        private PositionInfoLagerbestandViewModel _lagerbestandViewModel;
        private PositionInfoPalettenbestandViewModel _palettenbestandViewModel;
        private PositionInfoPalettenbestandViewModel _palettenbestandVaterViewModel;

        /// <summary>
        /// Resolved in the constructor; its Online flag decides which stock and picture tabs are
        /// added.
        /// </summary>
        internal ISettingsService _settingsService;

        /// <summary>
        /// May be null; the user field init and the storage place submit both allow for that.
        /// </summary>
        private readonly PositionErfassungViewModel _erfassungViewModel;

        public string TitleCaption { get; set; }
        public string Subtitle { get; set; }

        private ICommand _submitCommand;

        /// <summary>
        /// Completes only when the submit command has popped the page, carrying the position's memo
        /// and user fields.
        /// </summary>
        public Task<BelegKopfInfoPageResult> ClosedTask => _taskCompletionSource?.Task;
        /// <summary>
        /// Created once per page, so the page yields at most one result.
        /// </summary>
        internal TaskCompletionSource<BelegKopfInfoPageResult> _taskCompletionSource = 
            new TaskCompletionSource<BelegKopfInfoPageResult>();

        public MdeBelegPosition MdeBelegPosition { get; private set; }
        public MdeBelegBuilderBase MdeBuilder { get; }

        public IAsyncCommand<ArtikelPicturetem> OpenPictureCommand { get; private set; }
        public IEnumerable<MdeBelegartenUserFieldsItem> UserFields2Show { get; private set; }

        public BelegPositiondetailsPage(MdeBelegBuilderBase mdeBuilder, MdeBelegPosition mdeBelegPosition, PositionErfassungViewModel erfassungViewModel, string titleCaption, string subTitle)
        {
            // These are assigned first because ConfigurePositionInfoPages and the command lambdas
            // read MdeBelegPosition and MdeBuilder.
            TitleCaption = titleCaption;
            Subtitle = subTitle;
            MdeBelegPosition = mdeBelegPosition;
            MdeBuilder = mdeBuilder;

            // Must run before ConfigurePositionInfoPages, since it creates the named tab pages
            // that the method clears and re-adds.
            InitializeComponent();

            // Resolved before the tabs are configured, because the online-only cases read its
            // Online flag.
            _settingsService = Startup.ServiceProvider.GetService<ISettingsService>();
            _erfassungViewModel = erfassungViewModel;
            ConfigurePositionInfoPages(mdeBuilder);

            // The memo tab gets its own binding context with the position and this page, apart
            // from the page's other tabs.
            PositionArtikelInfoMemo.BindingContext = new PositionInfoMemoViewModel(mdeBelegPosition, this);
            SubmitCommand = new AsyncCommand(async () =>
            {
                if (UserFields2Show.Any())
                {
                    // The request for the SubmitUserFields event is sent with a copy of the user
                    // fields. Its event name is narrowed by the class name, so "E" with class "C"
                    // becomes "E.C". If validation fails, the page stays open and ClosedTask stays
                    // pending.
                    var request = MdeBuilder._belegartenEventsService.GetRequest(BelegartenSubmitEvents.SubmitUserFields, MdeBuilder, MdeBelegPosition);
                    request.UserDefinedFields = MdeBelegPosition.UserDefinedFields.Clone();
                    request.EventName = $"{request.EventName}.{MdeBelegPosition.UserDefinedFieldsClassName}";

                    if (!await MdeBuilder.ValidateEvent(request))
                        return;
                }

                // The page is popped before the result is set, so code awaiting ClosedTask resumes
                // after navigation back. A second run that reaches this point is ignored, so it
                // neither pops again nor sets the result twice.
                if (_submitted)
                    return;
                _submitted = true;

                // Awaited before the result is set, so whoever awaits ClosedTask resumes after the
                // navigation back has finished.
                await Navigation.PopAsync();
                _taskCompletionSource.TrySetResult(new BelegKopfInfoPageResult
                {
                    Memo = MdeBelegPosition.Memo,
                    UserFields = mdeBelegPosition.UserDefinedFields
                });
            });

            // Opens a new PicturePage for the tapped picture, using the picture's title and image
            // with this page's Subtitle.
            OpenPictureCommand = new AsyncCommand<ArtikelPicturetem>(async (api) =>
            {
                var picturePage = new PicturePage();

                picturePage.SetPicture(api.Titel, Subtitle, api.Bild);

                await Navigation.PushAsync(picturePage);
            });
        }

        public async Task InitUserFieldsMdeBelegPosition()
        {
            // The helper builds the user field controls into UserFieldsPositionStack for this
            // position's user field class and values.
            var ufHelper = new UserFieldsHelper(Navigation, MdeBuilder, MdeBelegPosition, MdeBelegPosition.UserDefinedFieldsClassName, 
                MdeBelegPosition.UserDefinedFields, UserFieldsPositionStack);

            // The second argument is true when there is no capture view model or its VENummer is
            // blank.
            await ufHelper.InitUserFields(UserFieldAnzeigeModus.PositionFuellen, string.IsNullOrWhiteSpace(_erfassungViewModel?.VENummer));

            UserFields2Show = ufHelper.UserFields2Show;

            // UserFields2Show is a plain property, so bindings on NoUserFields only refresh
            // through this notification.
            OnPropertyChanged(nameof(NoUserFields));
        }

        private void ConfigurePositionInfoPages(MdeBelegBuilderBase mdeBuilder)
        {
            // Removing from the last index down keeps each remaining index valid while the
            // collection shrinks.
            for (int n = Children.Count - 1; n >= 0; n--)
                Children.RemoveAt(n);

            // An empty or blank configured list falls back to this default order, which then sets
            // the order of the tabs.
            var detailAnzeige =
                !string.IsNullOrWhiteSpace(mdeBuilder.MdeBelegart.PositionInfoDetailAnzeige)
                    ? mdeBuilder.MdeBelegart.PositionInfoDetailAnzeige
                    : "tabChargenErfasst;tabSerienNrErfasst;tabUserFieldsPosition;tabMemo;tabAeltestesMHD;tabAeltesteSerienNr;tabLagerbestand;tabVersandeinheitenbestand;tabVersandeinheitenbestandVater;tabArtikelBilder";

            // Lowercasing makes matching ignore case, so "TabMemo;;tabLagerbestand" gives
            // "tabmemo", "" and "tablagerbestand". The empty entry is skipped, and names with no
            // case are ignored.
            var tabs = detailAnzeige.ToLower().Split(';');

            foreach (var tab in tabs)
            {
                if (string.IsNullOrWhiteSpace(tab))
                    continue;

                switch (tab)
                {
                    case "tabchargenerfasst":
                        // The batch tab appears only if at least one reference has a batch entry.
                        if (MdeBelegPosition.Referenzen.Exists(a => a.Chargen.Any()))
                            Children.Add(PositionArtikelInfoChargenErfasst);
                        break;
                    case "tabseriennrerfasst":
                        if (MdeBelegPosition.Referenzen.Exists(a => a.Serien.Any()))
                            Children.Add(PositionArtikelInfoSeriennummernErfasst);
                        break;
                    case "tabmemo":
                        Children.Add(PositionArtikelInfoMemo);
                        break;
                    case "tabaeltestesmhd":
                        {
                            // When offline, break leaves the case without adding the tab; every
                            // stock and picture case below follows this rule.
                            if (!_settingsService.Online)
                                break;
                            // A null Chargenpflicht counts as 0 and hides the tab, as does a
                            // non-stocked article or an inventory document type.
                            var show = MdeBelegPosition.Chargenpflicht.GetValueOrDefault() != 0 &&
                                       MdeBelegPosition.ArtikelItem.LagerfuehrungBool &&
                                       !mdeBuilder.MdeBelegart.IstInventurBool;
                            if (show)
                                Children.Add(PositionArtikelInfoAeltestesMhd);
                        }
                        break;
                    case "tabaeltesteseriennr":
                        {
                            if (!_settingsService.Online)
                                break;
                            // A null Nachweispflicht counts as 0 and hides the tab, in the same
                            // way as the batch condition above.
                            var show = MdeBelegPosition.Nachweispflicht.GetValueOrDefault() != 0 &&
                                       MdeBelegPosition.ArtikelItem.LagerfuehrungBool &&
                                       !mdeBuilder.MdeBelegart.IstInventurBool;
                            if (show)
                                Children.Add(PositionArtikelInfoAeltesteSerienNr);
                        }
                        break;
                    case "tablagerbestand":
                        {
                            if (!_settingsService.Online)
                                break;
                            var show = MdeBelegPosition.ArtikelItem.LagerfuehrungBool &&
                                       !mdeBuilder.MdeBelegart.IstInventurBool;
                            if (show)
                                Children.Add(PositionArtikelInfoLagerbestand);
                        }
                        break;
                    case "tabversandeinheitenbestand":
                        {
                            if (!_settingsService.Online)
                                break;
                            // Both Palettenbestand tabs share this condition, so they appear or
                            // disappear together.
                            var show = MdeBelegPosition.ArtikelItem.VersandeinheitenArtikelBool &&
                                       !mdeBuilder.MdeBelegart.IstInventurBool;
                            if (show)
                                Children.Add(PositionArtikelInfoPalettenbestand);
                        }
                        break;
                    case "tabversandeinheitenbestandvater":
                        {
                            if (!_settingsService.Online)
                                break;
                            var show = MdeBelegPosition.ArtikelItem.VersandeinheitenArtikelBool &&
                                       !mdeBuilder.MdeBelegart.IstInventurBool;
                            if (show)
                                Children.Add(PositionArtikelInfoPalettenbestandVater);
                        }
                        break;
                    case "tabartikelbilder":
                        {
                            if (!_settingsService.Online)
                                break;
                            // Article pictures need only the online state, with no article flag
                            // checked.
                            Children.Add(PositionArtikelInfoArtikelBild);
                        }
                        break;
                    case "tabuserfieldsposition":
                        // The user fields tab is added whenever it is listed, even before any
                        // fields are known.
                        Children.Add(UserFieldsPosition);
                        break;
                }
            }
        }

        /// <summary>
        /// Builds a new view model on each call and flattens every batch stock entry into list
        /// rows. The rows are sorted ascending by Verfallsdatum, so the earliest expiry comes
        /// first.
        /// </summary>
        private async Task InitDataAeltestesMhd()
        {
            try
            {
                if (_chargenBestand == null)
                    await InitChargenBestandData();

                var vm = new PositionInfoAeltestesMhdViewModel(Navigation);

                vm.PositionInfoAltesteMhdViewModelShow.AddRange(_chargenBestand.Values.SelectMany(a => ArtikelInfoAeltestesMhd.ToArtikelInfoLagerbestandList(a)).OrderBy(a => a.Verfallsdatum));

                PositionArtikelInfoAeltestesMhd.BindingContext = vm;
                ListAeltestesMhd.ItemsSource = vm.PositionInfoAltesteMhdViewModelShow;
            }
            finally
            {
            }
        }

        /// <summary>
        /// The same pattern for serial numbers: load on first use, flatten, then sort ascending by
        /// Verfallsdatum into a new view model.
        /// </summary>
        private async Task InitDataAeltesteSerienNr()
        {
            try
            {
                if (_serienNrBestand == null)
                    await InitSerienNrBestand();

                var vm = new PositionInfoAeltesteSerienNrViewModel(Navigation);
                vm.PositionInfoAltesteSerienNrViewModelShow.AddRange(_serienNrBestand.Values.SelectMany(a => ArtikelInfoAeltesteSerienNr.ToArtikelInfoLagerbestandList(a)).OrderBy(a => a.Verfallsdatum));

                PositionArtikelInfoAeltesteSerienNr.BindingContext = vm;
                ListAeltesteSerienNr.ItemsSource = vm.PositionInfoAltesteSerienNrViewModelShow;
            }
            finally
            {
            }
        }

        /// <summary>
        /// Loads the article stock if needed, looks up the short names of the main and pick storage
        /// places, then builds the stock view model and its command.
        /// </summary>
        private async Task InitLagerbestand()
        {
            try
            {
                if (_artikelBestand == null)
                    await InitArtikelBestandData();

                var hauptlagerplatz = string.Empty;
                var pickplatz = string.Empty;
                // A null or non-positive PlatzID leaves Hauptlagerplatz empty. A failed search
                // returning null leaves it null.
                if (MdeBelegPosition.ArtikelItem.PlatzID.GetValueOrDefault() > 0)
                {
                    var lp = await new LagerplatzDataProvider(Navigation).SearchAsync(0, 0, MdeBelegPosition.ArtikelItem.PlatzID.ToString(), false);
                    hauptlagerplatz = lp?.Kurzbezeichnung;
                }

                // The pick place comes from the article's USER_PickPlatzID user field and is
                // looked up only when its value is above 0.
                if (MdeBelegPosition.ArtikelItem.UserDefinedFields.Contains("USER_PickPlatzID"))
                {
                    var pickLp = MdeBelegPosition.ArtikelItem.UserDefinedFields["USER_PickPlatzID"].GetValue<int>();
                    if (pickLp > 0)
                    {
                        var lp = await new LagerplatzDataProvider(Navigation).SearchAsync(0, 0, pickLp.ToString(), false);
                        pickplatz = lp?.Kurzbezeichnung;
                    }
                }

                _lagerbestandViewModel = new PositionInfoLagerbestandViewModel(Navigation, MdeBelegPosition)
                {
                    Hauptlagerplatz = hauptlagerplatz,
                    Pickplatz = pickplatz,
                    SubmitLagerplatzCommand = new AsyncCommand(async () =>
                    {
                        // Nothing happens without a capture view model or a selected row. Find
                        // takes the first selected row.
                        if (_erfassungViewModel == null)
                            return;

                        var item = _lagerbestandViewModel.PosInfoLagerbestandList.Find(a => a.Selected);
                        if (item == null)
                            return;

                        var lp = await new LagerplatzDataProvider(Navigation).Get(item.PlatzId);
                        // If SetLagerplatz reports false, the bar stays visible and the page stays
                        // open.
                        var result = await _erfassungViewModel.SetLagerplatz(MdeBelegPosition, lp, false);
                        if (!result)
                            return;

                        SubmitLagerplatzBar.IsVisible = false;
                        await Navigation.PopAsync();
                    })
                };

                // Each stock entry becomes one row view model.
                if (_artikelBestand.Any())
                    _artikelBestand.Values.ForEach(a => _lagerbestandViewModel.PosInfoLagerbestandList.Add(new PositionInfoLagerbestandItemViewModel(Navigation, ArtikelInfoLagerbestand.ToArtikelInfoLagerbestand(a))) );

                PositionArtikelInfoLagerbestand.BindingContext = _lagerbestandViewModel;
                ListLagerbestand.ItemsSource = _lagerbestandViewModel.PosInfoLagerbestandList;
            }
            finally
            {
            }
        }

        /// <summary>
        /// Handmodus 0 puts content at the end. Any other value, or a null MdeUser (null == 0 is
        /// false), puts it at the start.
        /// </summary>
        public LayoutOptions MdeUserHandMode => MdeBuilder._settingsService.MdeUser?.Handmodus == 0
            ? LayoutOptions.EndAndExpand
            : LayoutOptions.StartAndExpand;

        /// <summary>
        /// True before InitUserFieldsMdeBelegPosition has run, while UserFields2Show is still null,
        /// as well as when it is empty.
        /// </summary>
        public bool NoUserFields => UserFields2Show == null || !UserFields2Show.Any();

        /// <summary>
        /// The getter always returns 1, and the setter drops its value and only raises a change
        /// notification.
        /// </summary>
        public decimal ProgressUserFields
        {
            get => 1M;
            set => OnPropertyChanged();
        }

        /// <summary>
        /// The setter raises PropertyChanged so that bindings pick up the command assigned in the
        /// constructor.
        /// </summary>
        public ICommand SubmitCommand
        {
            get => _submitCommand;
            set
            {
                _submitCommand = value;
                OnPropertyChanged();
            }
        }
    }
}
